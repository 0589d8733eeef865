' Maps the questionnaire type enumeration eQuestionario_Tipo to localized texts from ML.Valor and
' back. It also fills a list control with the four types and turns a bit-flag integer into a text
' listing the types whose bits are set. CarregaLista, Valor2Texto and Texto2Valor use the same
' resource keys, including their exact spelling and spacing. A key changed in one of them has to
' be changed in all three, or the lookups stop matching.
Imports TeldeRex
Imports SyleNia

Public Class BOQuestionario_Tipo

    ''' <summary>
    ''' oList is late bound and only needs an Items collection with Clear and Add. Each ListItem
    ''' holds the enum value as its value, in a fixed order.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)

        oList.Items.Clear()

        oList.Items.Add(New ListItem(ML.Valor("eQuestionario_Tipo_EstadoDeConsciencia "), eQuestionario_Tipo.EstadoDeConsciencia))
        oList.Items.Add(New ListItem(ML.Valor("eQuestionario_Tipo_ViasAereas "), eQuestionario_Tipo.ViasAereas))
        oList.Items.Add(New ListItem(ML.Valor("eQuestionario_Tipo_Pulso"), eQuestionario_Tipo.Pulso))
        oList.Items.Add(New ListItem(ML.Valor("eQuestionario_Tipo_Exposicao"), eQuestionario_Tipo.Exposicao))

    End Sub

    ''' <summary>
    ''' Values outside the four known types fall to Case Else and give an empty string.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eQuestionario_Tipo) As String

        Select Case Valor
            Case eQuestionario_Tipo.EstadoDeConsciencia
                Return ML.Valor("eQuestionario_Tipo_EstadoDeConsciencia ")
            Case eQuestionario_Tipo.ViasAereas
                Return ML.Valor("eQuestionario_Tipo_ViasAereas ")
            Case eQuestionario_Tipo.Pulso
                Return ML.Valor("eQuestionario_Tipo_Pulso")
            Case eQuestionario_Tipo.Exposicao
                Return ML.Valor("eQuestionario_Tipo_Exposicao")
            Case Else
                Return String.Empty
        End Select

    End Function

    ''' <summary>
    ''' Matching uses the text of the current ML language and must be exact. If no text matches, the
    ''' function reaches its end without a Return, so VB yields the default eQuestionario_Tipo
    ''' value, zero.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eQuestionario_Tipo

        Select Case Valor
            Case ML.Valor("eQuestionario_Tipo_EstadoDeConsciencia ")
                Return eQuestionario_Tipo.EstadoDeConsciencia
            Case ML.Valor("eQuestionario_Tipo_ViasAereas ")
                Return eQuestionario_Tipo.ViasAereas
            Case ML.Valor("eQuestionario_Tipo_Pulso")
                Return eQuestionario_Tipo.Pulso
            Case ML.Valor("eQuestionario_Tipo_Exposicao")
                Return eQuestionario_Tipo.Exposicao
        End Select

    End Function

    ''' <summary>
    ''' Each type n is tested as bit 2^(n-1). For example, a type with enum value 3 uses mask 4, and
    ''' a Valor of 6 (binary 110) has that bit set. Matching names are appended one per line in a
    ''' fixed order, so a non-empty result ends with a line break. Nothing, zero or negative input
    ''' returns "Nenhum".
    ''' </summary>
    Public Shared Function ValoresSelecionados(ByVal Valor As System.Nullable(Of Integer)) As String

        If Not Valor Is Nothing AndAlso Valor > 0 Then

            Dim Descr As New System.Text.StringBuilder()
            Dim Mask As Long
            Dim maskAux As System.Nullable(Of Long)

            Mask = 2 ^ (eQuestionario_Tipo.EstadoDeConsciencia - 1)
            maskAux = CType(Valor, Long) And Mask
            If maskAux = 2 ^ (eQuestionario_Tipo.EstadoDeConsciencia - 1) Then
                Descr.AppendLine(Valor2Texto(eQuestionario_Tipo.EstadoDeConsciencia))
            End If

            Mask = 2 ^ (eQuestionario_Tipo.Exposicao - 1)
            maskAux = CType(Valor, Long) And Mask
            If maskAux = 2 ^ (eQuestionario_Tipo.Exposicao - 1) Then
                Descr.AppendLine(Valor2Texto(eQuestionario_Tipo.Exposicao))
            End If

            Mask = 2 ^ (eQuestionario_Tipo.Pulso - 1)
            maskAux = CType(Valor, Long) And Mask
            If maskAux = 2 ^ (eQuestionario_Tipo.Pulso - 1) Then
                Descr.AppendLine(Valor2Texto(eQuestionario_Tipo.Pulso))
            End If

            Mask = 2 ^ (eQuestionario_Tipo.ViasAereas - 1)
            maskAux = CType(Valor, Long) And Mask
            If maskAux = 2 ^ (eQuestionario_Tipo.ViasAereas - 1) Then
                Descr.AppendLine(Valor2Texto(eQuestionario_Tipo.ViasAereas))
            End If

            Return Descr.ToString

        Else
            Return "Nenhum"
        End If

    End Function

End Class
