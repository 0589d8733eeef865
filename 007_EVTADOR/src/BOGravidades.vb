' Maps the six eGravidades severity values to localized labels, to fixed upper-case database
' codes, to display colours and to list entries. Labels come from ML.Valor with keys
' "eGravidades_" plus the member name. Valor2Texto and Texto2Valor are therefore inverses only
' while those resource texts stay distinct. CarregaListaParametro and Valor2TextoParametro let a
' semicolon-separated setting replace the labels, falling back to the ML resources entry by entry.
Imports TeldeRex

Public Class BOGravidades
    ''' <summary>
    ''' Works with any late-bound list control that exposes Items.Clear and Items.Add. Existing
    ''' items are discarded first. Each entry carries the localized label as text and the enum
    ''' member as value, in a fixed order from unharmed to death.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        oList.Items.Clear()
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eGravidades_Ileso"), eGravidades.Ileso))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eGravidades_Pequena"), eGravidades.Pequena))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eGravidades_Media"), eGravidades.Media))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eGravidades_Severa"), eGravidades.Severa))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eGravidades_Indeterminada"), eGravidades.Indeterminada))
        oList.Items.Add(New SyleNia.ListItem(ML.Valor("eGravidades_Morte"), eGravidades.Morte))
    End Sub

    ''' <summary>
    ''' Returns an empty string for any value outside the six members, such as an integer cast to
    ''' eGravidades that no Case covers.
    ''' </summary>
    Public Shared Function Valor2Texto(ByVal Valor As eGravidades) As String
        Select Case Valor
            Case eGravidades.Ileso
                Return ML.Valor("eGravidades_Ileso")
            Case eGravidades.Pequena
                Return ML.Valor("eGravidades_Pequena")
            Case eGravidades.Media
                Return ML.Valor("eGravidades_Media")
            Case eGravidades.Severa
                Return ML.Valor("eGravidades_Severa")
            Case eGravidades.Indeterminada
                Return ML.Valor("eGravidades_Indeterminada")
            Case eGravidades.Morte
                Return ML.Valor("eGravidades_Morte")
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' This is the reverse of Valor2Texto. Text is compared against the labels ML.Valor returns at
    ''' call time, so it must match exactly, including letter case.
    ''' </summary>
    Public Shared Function Texto2Valor(ByVal Valor As String) As eGravidades
        Select Case Valor
            Case ML.Valor("eGravidades_Ileso")
                Return eGravidades.Ileso
            Case ML.Valor("eGravidades_Pequena")
                Return eGravidades.Pequena
            Case ML.Valor("eGravidades_Media")
                Return eGravidades.Media
            Case ML.Valor("eGravidades_Severa")
                Return eGravidades.Severa
            Case ML.Valor("eGravidades_Indeterminada")
                Return eGravidades.Indeterminada
            Case ML.Valor("eGravidades_Morte")
                Return eGravidades.Morte
            Case Else

        End Select
    End Function

    ''' <summary>
    ''' Matches fixed upper-case codes that do not depend on the interface language. The comparison
    ''' is case-sensitive, so "Ileso" matches no Case.
    ''' </summary>
    Public Shared Function Texto2ValorSQL(ByVal Valor As String) As eGravidades
        Select Case Valor
            Case "ILESO"
                Return eGravidades.Ileso
            Case "PEQUENA"
                Return eGravidades.Pequena
            Case "MEDIA"
                Return eGravidades.Media
            Case "SEVERA"
                Return eGravidades.Severa
            Case "INDETERMINADA"
                Return eGravidades.Indeterminada
            Case "MORTE"
                Return eGravidades.Morte
            Case Else

        End Select
    End Function

    ''' <summary>
    ''' Any value outside the six members yields Gray.
    ''' </summary>
    Public Shared Function CorGravidade(ByVal Valor As eGravidades) As System.Drawing.Color
        Select Case Valor
            Case Is = eGravidades.Ileso
                Return System.Drawing.Color.Green
            Case Is = eGravidades.Indeterminada
                Return System.Drawing.Color.Blue
            Case Is = eGravidades.Media
                Return System.Drawing.Color.Orange
            Case Is = eGravidades.Morte
                Return System.Drawing.Color.Black
            Case Is = eGravidades.Pequena
                Return System.Drawing.Color.Yellow
            Case Is = eGravidades.Severa
                Return System.Drawing.Color.Red
            Case Else
                Return System.Drawing.Color.Gray
        End Select
    End Function

    ''' <summary>
    ''' Uses the same order and values as CarregaLista, but each label goes through
    ''' Valor2TextoParametro so a configured list can rename entries.
    ''' </summary>
    Public Shared Sub CarregaListaParametro(ByVal oList As Object, ByVal valoresParametro As String)
        With oList.Items
            .Clear()
            .Add(New SyleNia.ListItem(Valor2TextoParametro(eGravidades.Ileso, valoresParametro), eGravidades.Ileso))
            .Add(New SyleNia.ListItem(Valor2TextoParametro(eGravidades.Pequena, valoresParametro), eGravidades.Pequena))
            .Add(New SyleNia.ListItem(Valor2TextoParametro(eGravidades.Media, valoresParametro), eGravidades.Media))
            .Add(New SyleNia.ListItem(Valor2TextoParametro(eGravidades.Severa, valoresParametro), eGravidades.Severa))
            .Add(New SyleNia.ListItem(Valor2TextoParametro(eGravidades.Indeterminada, valoresParametro), eGravidades.Indeterminada))
            .Add(New SyleNia.ListItem(Valor2TextoParametro(eGravidades.Morte, valoresParametro), eGravidades.Morte))
        End With
    End Sub

    ''' <summary>
    ''' Treats valoresParametro as labels indexed by the enum's numeric value minus one. With
    ''' "A;B;C", a member whose value is 2 returns "B", while a member whose value is 4 finds no
    ''' fourth part and falls back to Valor2Texto. Null, empty or whitespace-only input always uses
    ''' the ML labels.
    ''' </summary>
    Public Shared Function Valor2TextoParametro(valor As eGravidades, valoresParametro As String) As String
        If Not String.IsNullOrWhiteSpace(valoresParametro) Then
            Dim pars As String() = valoresParametro.Split(";")
            ' The number of parts must exceed the index; for example, three parts allow indexes 0
            ' to 2.
            If pars.Length > CByte(valor) - 1 Then
                Return pars(CByte(valor) - 1)
            End If
        End If

        Return Valor2Texto(valor)
    End Function
End Class
