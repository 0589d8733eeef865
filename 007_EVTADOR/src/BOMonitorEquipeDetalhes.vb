' Holds one team's monitoring snapshot: team and vehicle records, GPS data, timestamps of the last
' ping, GPS fixes, communications and mobile events, and recent success and failure counts.
' DefineSituacao turns these into three inherited statuses (device, team GPS, vehicle GPS) by
' measuring ages against a reference time and the validity windows in BOMonitorDevices. ToString
' renders a multi-line report from the same fields and those stored statuses. DefineSituacao must
' therefore run after the fields change for the report's status lines to match them.
Option Explicit On
Option Strict On

<Serializable()> _
Public Class BOMonitorEquipeDetalhes
    Inherits BOMonitorEquipe

    Public Property Equipe As BOEquipe
    Public Property Veiculo As BOVeiculo

    Public Property GPSEquipe As BOGPSDado
    Public Property GPSVeiculo As BOGPSDado
    Public Property HorarioUltimoPing As Nullable(Of DateTime)
    Public Property HorarioUltimaPosicaoGPSEquipe As Nullable(Of DateTime)
    Public Property HorarioUltimaPosicaoGPSVeiculo As Nullable(Of DateTime)
    Public Property HorarioUltimaComunicacaoSucesso As Nullable(Of DateTime)
    Public Property HorarioUltimaComunicacaoFalha As Nullable(Of DateTime)
    Public Property HorarioUltimoEventoSAPHMovel As Nullable(Of DateTime)

    Public Property FalhasComunicacaoRecentes As Nullable(Of Integer)
    Public Property SucessosComunicacaoRecentes As Nullable(Of Integer)

    ''' <summary>
    ''' Statuses are judged against agora rather than the clock, so a snapshot can be evaluated at
    ''' any instant. All three statuses are written on every call, overwriting earlier results.
    ''' </summary>
    Public Sub DefineSituacao(ByVal agora As DateTime)

        If Equipe Is Nothing Then
            SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Indefinido
        ElseIf String.IsNullOrWhiteSpace(Equipe.GPSId) Then
            SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Nenhum
            SituacaoGPSEquipe = BOMonitorDevices.eSituacaoDevice.Nenhum
        ElseIf (Not FalhasComunicacaoRecentes.HasValue) Or (Not SucessosComunicacaoRecentes.HasValue) Then
            SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Indefinido
        ElseIf FalhasComunicacaoRecentes.HasValue AndAlso (FalhasComunicacaoRecentes.Value > 0) Then

            ' With recent failures, a success later than the last failure gives Ok, an older
            ' success gives Advertencia, and no success at all gives Critico.
            If HorarioUltimaComunicacaoSucesso.HasValue Then

                ' This is a lifted comparison: with no failure time the result is Nothing, which
                ' If treats as False, so the outcome is Ok. Equal times also give Ok.
                If HorarioUltimaComunicacaoSucesso < HorarioUltimaComunicacaoFalha Then
                    SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Advertencia
                Else
                    SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Ok
                End If
            Else
                'Só falhas recentes.
                SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Critico
            End If
        ElseIf (HorarioUltimaComunicacaoSucesso.HasValue) Then
            ' With zero recent failures, any recorded success means Ok; otherwise a fresh GPS fix,
            ' ping or mobile event is tried, in that order, and Advertencia is the fallback.
            SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Ok
        ElseIf (HorarioUltimaPosicaoGPSEquipe.HasValue) AndAlso (agora.Subtract(HorarioUltimaPosicaoGPSEquipe.Value).TotalMinutes < BOMonitorDevices.ValidadeGPSMinutos) Then
            SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Ok
        ElseIf (HorarioUltimoPing.HasValue) AndAlso (agora.Subtract(HorarioUltimoPing.Value).TotalMinutes < BOMonitorDevices.ValidadePingMinutos) Then
            SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Ok
        ElseIf (HorarioUltimoEventoSAPHMovel.HasValue) AndAlso (agora.Subtract(HorarioUltimoEventoSAPHMovel.Value).TotalMinutes < BOMonitorDevices.ValidadeEventoSAPHMovel) Then
            SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Ok
        Else
            SituacaoDevice = BOMonitorDevices.eSituacaoDevice.Advertencia
        End If

        ' Team GPS is judged independently of the device status: no fix gives Critico, a stale fix
        ' Advertencia, a fresh fix Ok.
        If Equipe IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(Equipe.GPSId) Then

                If (HorarioUltimaPosicaoGPSEquipe.HasValue) Then
                    If (agora.Subtract(HorarioUltimaPosicaoGPSEquipe.Value).TotalMinutes < BOMonitorDevices.ValidadeGPSMinutos) Then
                        SituacaoGPSEquipe = BOMonitorDevices.eSituacaoDevice.Ok
                    Else
                        SituacaoGPSEquipe = BOMonitorDevices.eSituacaoDevice.Advertencia
                    End If
                Else
                    SituacaoGPSEquipe = BOMonitorDevices.eSituacaoDevice.Critico
                End If
            Else
                SituacaoGPSEquipe = BOMonitorDevices.eSituacaoDevice.Nenhum
            End If
        Else
            SituacaoGPSEquipe = BOMonitorDevices.eSituacaoDevice.Indefinido
        End If

        ' Vehicle GPS is judged only when a team is present. A missing team gives Indefinido even
        ' if Veiculo is set, while a missing vehicle or a vehicle without a GPS identifier gives
        ' Nenhum.
        If Equipe IsNot Nothing Then
            If Veiculo IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(Veiculo.GPSId) Then
                    If (HorarioUltimaPosicaoGPSVeiculo.HasValue) Then
                        If (agora.Subtract(HorarioUltimaPosicaoGPSVeiculo.Value).TotalMinutes < BOMonitorDevices.ValidadeGPSMinutos) Then
                            SituacaoGPSVeiculo = BOMonitorDevices.eSituacaoDevice.Ok
                        Else
                            SituacaoGPSVeiculo = BOMonitorDevices.eSituacaoDevice.Advertencia
                        End If
                    Else
                        SituacaoGPSVeiculo = BOMonitorDevices.eSituacaoDevice.Critico
                    End If
                Else
                    SituacaoGPSVeiculo = BOMonitorDevices.eSituacaoDevice.Nenhum
                End If
            Else
                SituacaoGPSVeiculo = BOMonitorDevices.eSituacaoDevice.Nenhum
            End If
        Else
            SituacaoGPSVeiculo = BOMonitorDevices.eSituacaoDevice.Indefinido
        End If

    End Sub


    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder
        Dim spaces As String = ""
        spaces = spaces.PadLeft(3)

        ' Each section prints only when its BOMonitorDevices flag is on. Values go on an indented
        ' line after their label, and dates use the current culture's short date and time formats.
        If BOMonitorDevices.MonitorarComunicacaoDevices Then
            If Equipe IsNot Nothing Then

                If FalhasComunicacaoRecentes.HasValue AndAlso SucessosComunicacaoRecentes.HasValue Then

                    ' Successes come before failures, so 5 successes and 2 failures render as
                    ' (5/2).
                    sb.AppendFormat("Comunicações recentes (sucessos/falhas): {0}{1}({2}/{3}){0}", vbCrLf, spaces, SucessosComunicacaoRecentes.Value.ToString, FalhasComunicacaoRecentes.Value.ToString)

                    If HorarioUltimaComunicacaoSucesso.HasValue Then
                        sb.AppendFormat("Último Sucesso: {0}{1}{2} {3}{0}", vbCrLf, spaces, HorarioUltimaComunicacaoSucesso.Value.ToShortDateString, HorarioUltimaComunicacaoSucesso.Value.ToShortTimeString)
                    End If
                    If HorarioUltimaComunicacaoFalha.HasValue Then
                        sb.AppendFormat("Última falha: {0}{1}{2} {3}{0}", vbCrLf, spaces, HorarioUltimaComunicacaoFalha.Value.ToShortDateString, HorarioUltimaComunicacaoFalha.Value.ToShortTimeString)
                    End If
                End If

                If HorarioUltimoEventoSAPHMovel.HasValue Then
                    sb.AppendFormat("Último evento móvel: {0}{1}{2} {3}{0}", vbCrLf, spaces, HorarioUltimoEventoSAPHMovel.Value.ToShortDateString, HorarioUltimoEventoSAPHMovel.Value.ToShortTimeString)
                Else
                    sb.AppendFormat("Sem evento móvel recente. {0}", vbCrLf)
                End If

                If HorarioUltimoPing.HasValue Then
                    sb.AppendFormat("Último ping: {0}{1}{2} {3}{0}", vbCrLf, spaces, HorarioUltimoPing.Value.ToShortDateString, HorarioUltimoPing.Value.ToShortTimeString)
                Else
                    sb.AppendFormat("Sem ping recente. {0}", vbCrLf)
                End If

                ' This is the stored status from the last DefineSituacao call, not one recomputed
                ' from the current fields.
                sb.AppendFormat("Situação do Dispositivo: {0}{1}{2}{0}", vbCrLf, spaces, SituacaoDevice.ToString)
            Else
                sb.AppendFormat("Sem informações da equipe{0}", vbCrLf)
            End If
        End If

        If BOMonitorDevices.MonitorarGPSEquipe Then
            If Equipe Is Nothing Then
                ' When communication monitoring is on, the missing-team message was already
                ' written above, so it is not repeated.
                If Not BOMonitorDevices.MonitorarComunicacaoDevices Then
                    sb.AppendFormat("Sem informações da equipe{0}", vbCrLf)
                End If
            Else
                sb.AppendLine()
                If Not String.IsNullOrWhiteSpace(Equipe.GPSId) Then
                    ' Index 1 is the identifier and index 0 the line break, so the ID sits on the
                    ' label's line without indent.
                    sb.AppendFormat("GPS ID: {1}{0}", vbCrLf, Equipe.GPSId.ToString)
                    If (HorarioUltimaPosicaoGPSEquipe.HasValue) Then
                        sb.AppendFormat("Última posição GPS: {0}{1}{2} {3}{0}", vbCrLf, spaces, HorarioUltimaPosicaoGPSEquipe.Value.ToShortDateString, HorarioUltimaPosicaoGPSEquipe.Value.ToShortTimeString)
                    Else
                        sb.AppendFormat("Sem coordenada GPS recente. {0}", vbCrLf)
                    End If
                    sb.AppendFormat("Situação do GPS Equipe: {0}{1}{2}{0}", vbCrLf, spaces, SituacaoGPSEquipe.ToString)
                Else
                    sb.AppendFormat("Equipe sem GPS ID.{0}", vbCrLf)
                End If
            End If
        End If

        ' Unlike the vehicle status, this section does not depend on Equipe, so a vehicle can be
        ' listed while its GPS status reads Indefinido.
        If BOMonitorDevices.MonitorarGPSVeiculo Then
            sb.AppendLine()
            If Veiculo IsNot Nothing Then
                sb.AppendFormat("Veículo: {0}{1}{2} {3}{0}", vbCrLf, spaces, Veiculo.Modelo, Veiculo.Placa)
                If Not String.IsNullOrWhiteSpace(Veiculo.GPSId) Then
                    sb.AppendFormat("GPS ID: {1}{0}", vbCrLf, Veiculo.GPSId.ToString)
                    If (HorarioUltimaPosicaoGPSVeiculo.HasValue) Then
                        sb.AppendFormat("Última posição GPS: {0}{1}{2} {3}{0}", vbCrLf, spaces, HorarioUltimaPosicaoGPSVeiculo.Value.ToShortDateString, HorarioUltimaPosicaoGPSVeiculo.Value.ToShortTimeString)
                    Else
                        sb.AppendFormat("Sem coordenada GPS recente. {0}", vbCrLf)
                    End If
                    sb.AppendFormat("Situação do GPS Veículo: {0}{1}{2}{0}", vbCrLf, spaces, SituacaoGPSVeiculo.ToString)
                Else
                    sb.AppendFormat("Veículo sem GPS ID.{0}", vbCrLf)
                End If
            Else
                sb.AppendFormat("Sem informações do veículo{0}", vbCrLf)
            End If
        End If

        ' Horario comes from the base class. Placeholders built without it skip this line.
        If Me.Horario.HasValue Then
            sb.AppendLine()
            sb.AppendFormat("Informação obtida em: {0}{1}{2} {3}{0}", vbCrLf, spaces, Me.Horario.Value.ToShortDateString, Me.Horario.Value.ToShortTimeString)
        End If


        Return sb.ToString
    End Function


End Class
