' Fills a GPS record for each event that lacks one, matching the event's time to the nearest team
' and vehicle GPS readings. Processa starts IniciaProcessamento on a background task, and only
' when no earlier run is still active. IniciaProcessamento cuts a window of hours before the
' current hour into slices of Intervalo minutes and hands each slice to ProcessaPeriodo.
' ProcessaPeriodo reads GPS per team, widened by Margem minutes, and uses CoordenadaMaisProxima to
' choose a reading for each event. Parar is checked between steps so that a stop request ends the
' work early. The four parameter properties are loaded on first read and kept per instance.
Imports System.Threading.Tasks
Imports SAPHPBO.Enumeradores

Public Class ProcessadorEventoGPS

    ''' <summary>
    ''' Stop flag. Processa reads it before starting a run, and the loops check it between steps.
    ''' Setting it True ends the current run at the next check and blocks new runs.
    ''' </summary>
    Public Property Parar As Boolean

    ''' <summary>
    ''' The background run started by Processa. Its state decides whether a new run may start.
    ''' </summary>
    Private tarefa As Task

    ''' <summary>
    ''' Minutes added before and after a team's events when reading GPS, and the strict limit on how
    ''' far a chosen reading may be from its event. Zero is accepted, but then no reading can pass
    ''' the limit.
    ''' </summary>
    Public ReadOnly Property Margem As Integer
        Get
            ' The Static local keeps the value across reads on this instance. It stays empty when
            ' the load throws, so the next read tries again.
            Static valor As Integer?
            If Not valor.HasValue Then
                Dim parametro As New BOParametro
                If Not parametro.CarregaAK1(eParametros.EventoGPSMargem, Nothing, Nothing) Then
                    Throw New ApplicationException(String.Format("Parâmetro {0} não encontrado.", eParametros.EventoGPSMargem))
                End If
                ' A null value counts as 0 and passes this check. It is then stored as null, so it
                ' is never cached: it is reloaded on every read and returns 0.
                If parametro.ValorInt.GetValueOrDefault(0) < 0 Then
                    Throw New ApplicationException(String.Format("Parâmetro {0}({1}) está configurado com um valor inválido.", parametro.Nome, parametro.TipoParametro))
                End If
                valor = parametro.ValorInt
            End If
            Return valor.GetValueOrDefault(0)
        End Get

    End Property

    ''' <summary>
    ''' Length in minutes of each slice in IniciaProcessamento. A null value counts as 0 and is
    ''' rejected by the minimum of 30.
    ''' </summary>
    Public ReadOnly Property Intervalo As Integer
        Get
            Static valor As Integer?
            If Not valor.HasValue Then
                Dim parametro As New BOParametro
                If Not parametro.CarregaAK1(eParametros.EventoGPSIntervaloProcessamento, Nothing, Nothing) Then
                    Throw New ApplicationException(String.Format("Parâmetro {0} não encontrado.", eParametros.EventoGPSIntervaloProcessamento))
                End If
                If parametro.ValorInt.GetValueOrDefault(0) < 30 Then
                    Throw New ApplicationException(String.Format("Parâmetro {0}({1}) está configurado com um valor inválido. Por favor especifique um valor a partir de 30.", parametro.Nome, parametro.TipoParametro))
                End If
                valor = parametro.ValorInt
            End If
            Return valor.GetValueOrDefault(0)
        End Get

    End Property

    ''' <summary>
    ''' How many hours before the current hour the window starts. Must be greater than 0.
    ''' </summary>
    Public ReadOnly Property PeriodoInicio As Integer
        Get
            Static valor As Integer?
            If Not valor.HasValue Then
                Dim parametro As New BOParametro
                If Not parametro.CarregaAK1(eParametros.EventoGPSPeriodoInicio, Nothing, Nothing) Then
                    Throw New ApplicationException(String.Format("Parâmetro {0} não encontrado.", eParametros.EventoGPSPeriodoInicio))
                End If
                If parametro.ValorInt.GetValueOrDefault(0) <= 0 Then
                    Throw New ApplicationException(String.Format("Parâmetro {0}({1}) está configurado com um valor inválido. Por favor especifique um valor maior que 0.", parametro.Nome, parametro.TipoParametro))
                End If
                valor = parametro.ValorInt
            End If
            Return valor.GetValueOrDefault(0)
        End Get

    End Property


    ''' <summary>
    ''' How many hours before the current hour the window ends. Zero means the window runs up to the
    ''' start of the current hour.
    ''' </summary>
    Public ReadOnly Property PeriodoFim As Integer
        Get
            Static valor As Integer?
            If Not valor.HasValue Then
                Dim parametro As New BOParametro
                If Not parametro.CarregaAK1(eParametros.EventoGPSPeriodoFim, Nothing, Nothing) Then
                    Throw New ApplicationException(String.Format("Parâmetro {0} não encontrado.", eParametros.EventoGPSPeriodoFim))
                End If
                If parametro.ValorInt.GetValueOrDefault(0) < 0 Then
                    Throw New ApplicationException(String.Format("Parâmetro {0}({1}) está configurado com um valor inválido. Por favor especifique um valor maior ou igual a 0.", parametro.Nome, parametro.TipoParametro))
                End If
                valor = parametro.ValorInt
            End If
            Return valor.GetValueOrDefault(0)
        End Get

    End Property

    Public Sub Processa()

        ' A new run starts only when none exists or the previous one has finished, so repeated
        ' calls never overlap runs. The call returns without waiting.
        If tarefa Is Nothing OrElse tarefa.IsCompleted OrElse tarefa.IsCanceled Then
            If Parar Then
                Exit Sub
            End If

            tarefa = Task.Run(Sub()
                                  IniciaProcessamento()
                              End Sub)
        End If

    End Sub

    ''' <summary>
    ''' Example: at 14:37 with PeriodoInicio 24, PeriodoFim 2 and Intervalo 60, the window runs from
    ''' 14:00 yesterday to 12:00 today in 22 one-hour slices. If PeriodoFim is at least
    ''' PeriodoInicio, the loop never runs.
    ''' </summary>
    Private Sub IniciaProcessamento()

        Try
            Dim hoje = BOMisc.DataHoraAtual(Nothing, Nothing)
            ' Truncates to the start of the current hour, so every window is aligned to whole
            ' hours.
            Dim ultimoHorario = hoje.Date.AddHours(hoje.Hour)
            Dim primeiroHorario = ultimoHorario.AddHours(-PeriodoInicio)
            Dim ultimoVariacao = ultimoHorario.AddHours(-PeriodoFim)
            Dim primeiroVariacao = primeiroHorario
            While primeiroVariacao < ultimoVariacao And Not Parar

                Dim ultimoVariacaoAtual = primeiroVariacao.AddMinutes(Intervalo)
                ' Clamps the last slice to the window end. With Intervalo 45 and a two-hour
                ' window, the slices are 45, 45 and 30 minutes.
                If ultimoVariacaoAtual > ultimoVariacao Then
                    ultimoVariacaoAtual = ultimoVariacao
                End If

                ' A failure here escapes the loop, so the remaining slices are skipped and the
                ' error is logged below.
                ProcessaPeriodo(primeiroVariacao, ultimoVariacaoAtual)

                primeiroVariacao = ultimoVariacaoAtual
            End While

        Catch ex As Exception

            ' The error is logged here because Processa never waits on the task, so nothing else
            ' would see the exception.
            Call BOUtil.EventMsg(ex, EventLogEntryType.Error, BOUtil.eEventID.EventoGPS_ErroProcessamento)

        End Try

    End Sub

    ''' <summary>
    ''' Handles one slice: loads the events in the slice that have no GPS record, then works team by
    ''' team so that GPS is read once per team for that team's whole time range.
    ''' </summary>
    Public Sub ProcessaPeriodo(ByVal inicio As DateTime, ByVal fim As DateTime)

        Dim totalEventos = 0
        Dim totalProcessados = 0

        Try
            Dim eventos = BOEvento.CarregaArray(New FiltroEvento With {.DatahoraI = inicio,
                                                                       .DatahoraF = fim,
                                                                       .ExisteEventoGPS = False}, 0, Nothing, eDatabases.DataWarehouse).ToList
            ' Set before the loop, so the Finally message reports the count even after a failure
            ' or a stop.
            totalEventos = eventos.Count

            ' CodEquipe.Value throws for an event with no team. That exception is wrapped by the
            ' Catch below.
            For Each codEquipe In eventos.Select(Function(x) x.CodEquipe.Value).Distinct

                ' Exit Sub inside the Try still runs the Finally, so a stopped slice also logs its
                ' counts.
                If Parar Then Exit Sub

                ' GPS is read from the earliest event minus Margem to the latest plus Margem: events
                ' at 10:05 and 10:40 with Margem 5 read 10:00 to 10:45.
                Dim ultimoEquipe = eventos.Where(Function(x) x.CodEquipe = codEquipe).Max(Function(y) y.Datahora.Value)
                Dim primeiroEquipe = eventos.Where(Function(x) x.CodEquipe = codEquipe).Min(Function(y) y.Datahora.Value)
                Dim coordenadasEquipe = BOGPSDado.CarregaListaHistoricoEquipeGPSIDs(codEquipe,
                                                                                    primeiroEquipe.AddMinutes(-Margem),
                                                                                    ultimoEquipe.AddMinutes(Margem),
                                                                                    Nothing)


                If Parar Then Exit Sub

                ' Vehicle GPS for the team is read over the same widened window as the team's own
                ' GPS.
                Dim coordenadasVeiculos = BOGPSDado.CarregaListaHistoricoEquipeVeiculosGPSIDs(codEquipe,
                                                                                       primeiroEquipe.AddMinutes(-Margem),
                                                                                       ultimoEquipe.AddMinutes(Margem),
                                                                                       Nothing)


                If Parar Then Exit Sub

                ' CoordenadaMaisProxima stops at the first reading farther away than the best so
                ' far, so it depends on this sort placing readings in time order.
                coordenadasEquipe.Sort()
                coordenadasVeiculos.Sort()

                For Each evento In eventos.Where(Function(x) x.CodEquipe = codEquipe)
                    If Parar Then Exit Sub
                    Dim eventoGPS As New BOEventoGPS

                    ' Events that already have a record are skipped, so rerunning a slice adds no
                    ' duplicates. totalProcessados counts only new saves.
                    If Not eventoGPS.CarregaAK1(evento.CodEvento.Value, Nothing) Then
                        eventoGPS.CodEvento = evento.CodEvento

                        Dim coordenadaMaisProxima = Me.CoordenadaMaisProxima(coordenadasEquipe, evento.Datahora.Value)
                        Dim veiculoMaisProximo = Me.CoordenadaMaisProxima(coordenadasVeiculos, evento.Datahora.Value)

                        ' The record is saved even when both lookups return Nothing, leaving only
                        ' CodEvento set.
                        If coordenadaMaisProxima IsNot Nothing Then
                            'Se achou uma coordenada dentro da margem, preenche o evento_GPS
                            eventoGPS.DatahoraEquipe = coordenadaMaisProxima.GpsDh
                            eventoGPS.GpsIdEquipe = coordenadaMaisProxima.GpsId
                            eventoGPS.GpsLatEquipe = coordenadaMaisProxima.GpsLat
                            eventoGPS.GpsLongEquipe = coordenadaMaisProxima.GpsLong
                        End If

                        If veiculoMaisProximo IsNot Nothing Then
                            'Se achou uma coordenada dentro da margem, preenche o evento_GPS
                            eventoGPS.DatahoraVeiculo = veiculoMaisProximo.GpsDh
                            eventoGPS.GpsIdVeiculo = veiculoMaisProximo.GpsId
                            eventoGPS.GpsLatVeiculo = veiculoMaisProximo.GpsLat
                            eventoGPS.GpsLongVeiculo = veiculoMaisProximo.GpsLong
                        End If

                        eventoGPS.Salva(Nothing)
                        totalProcessados += 1
                    End If
                Next
            Next

        Catch ex As Exception

            ' Adds the slice bounds to the message and keeps the original error as the inner
            ' exception.
            Throw New ApplicationException("Erro durante o processamento das coordenadas GPS do período entre " & inicio.ToString & " e " & fim.ToString, ex)

        Finally

            ' Runs on success, failure and stop alike, so each slice writes exactly one
            ' information entry.
            Call BOUtil.EventMsg("Eventos sem GPS no período entre " & inicio.ToString & " e " & fim.ToString & ": " & totalEventos & ". Processados: " & totalProcessados, EventLogEntryType.Information, BOUtil.eEventID.EventoGPS_InfoProcessamento)

        End Try


    End Sub

    ''' <summary>
    ''' Example: readings at 10:00, 10:04 and 10:09, an event at 10:05 and Margem 5 give gaps of 5,
    ''' 1 and 4 minutes. The scan stops at 10:09 because 4 is not below 1, and 10:04 is returned
    ''' because 1 is below 5. An empty list returns Nothing.
    ''' </summary>
    Private Function CoordenadaMaisProxima(ByVal coordenadas As List(Of BOGPSDado), ByVal horario As DateTime) As BOGPSDado

        Dim coordenadaEscolhida As BOGPSDado = Nothing

        If coordenadas.Count = 0 Then

            'Nenhuma coordenada encontrada

        ElseIf coordenadas.Count = 1 Then

            'Se houver apenas uma coordenada na lista, assume-a, já que o query só a retorna caso esteja dentro da margem
            coordenadaEscolhida = coordenadas(0)

        Else

            'Se houver uma lista de coordenadas, compara-as para ver qual está menos distante (em minutos)
            Dim menorTotalEmMinutos = 99999999999.0
            ' The large starting value means the first reading is always taken. On a tie the scan
            ' stops and keeps the earlier reading.
            For Each coordenada In coordenadas
                Dim minutosDiferenca = Math.Abs(coordenada.GpsDh.Value.Subtract(horario).TotalMinutes)
                If minutosDiferenca >= menorTotalEmMinutos Then
                    Exit For
                Else
                    coordenadaEscolhida = coordenada
                    menorTotalEmMinutos = minutosDiferenca
                End If
            Next

        End If

        ' The check is strict: a reading exactly Margem minutes away is rejected. A single reading
        ' is also checked here, even though it skipped the comparison.
        If coordenadaEscolhida IsNot Nothing AndAlso Math.Abs(coordenadaEscolhida.GpsDh.Value.Subtract(horario).TotalMinutes) < Margem Then
            Return coordenadaEscolhida
        Else
            Return Nothing
        End If

    End Function

End Class
