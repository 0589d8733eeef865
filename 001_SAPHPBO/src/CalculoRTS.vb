''' <summary>
''' Computes a Revised Trauma Score. Glasgow, respiratory rate and systolic pressure are each coded
''' 0–4 by band, multiplied by their own weight, summed and rounded to two decimals.
''' </summary>
Public Class CalculoRTS

    ''' <summary>
    ''' Returns Nothing if any input is missing. For example, Glasgow 15 gives 3.7472, FR 16 gives
    ''' 1.1632 and PAS 120 gives 2.9304, for a sum of 7.8408 that rounds to 7.84.
    ''' </summary>
    Public Shared Function CalculaRTS(glasgow As Integer?, fr As Integer?, pas As Integer?) As Decimal?

        If Not glasgow.HasValue OrElse Not fr.HasValue OrElse Not pas.HasValue Then Return Nothing

        Dim rts As Decimal = PesoGlasgow(glasgow.Value) + PesoFR(fr.Value) + PesoPas(pas.Value)

        Return Math.Round(rts, 2)
    End Function

    Private Shared Function PesoGlasgow(valor As Integer) As Decimal

        Dim peso As Decimal
        If valor >= 13 Then
            peso = 4
        ElseIf valor >= 9 Then
            peso = 3
        ElseIf valor >= 6 Then
            peso = 2
        ElseIf valor >= 4 Then
            peso = 1
        Else
            peso = 0
        End If

        Return peso * 0.9368D
    End Function

    Private Shared Function PesoPas(valor As Integer) As Decimal
        Dim peso As Decimal

        If valor > 89 Then
            peso = 4
        ElseIf valor >= 76 Then
            peso = 3
        ElseIf valor >= 50 Then
            peso = 2
        ElseIf valor >= 1 Then
            peso = 1
        Else
            peso = 0
        End If

        Return peso * 0.7326D
    End Function

    Private Shared Function PesoFR(valor As Integer) As Decimal
        Dim peso As Decimal

        ' Verificando a pontuação para a Frequência Respiratória (FR)
        If valor > 29 Then
            peso = 3
        ElseIf valor >= 10 Then
            peso = 4
        ElseIf valor >= 6 Then
            peso = 2
        ElseIf valor >= 1 Then
            peso = 1
        Else
            peso = 0
        End If

        Return peso * 0.2908D
    End Function
End Class
