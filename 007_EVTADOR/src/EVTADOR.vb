''' <summary>
''' Supplies small bindable types: Hospital, Sexo and Turno pair a value with display text, and
''' their shared functions build new BindingList collections for combo boxes. Hospital lists are
''' read by handing an empty ListBox to BOHospital.CarregaListaAK1 and copying its items behind a
''' placeholder entry. Turno holds an optional hour range, validates it in its string constructor or
''' in Validade, and tests overlap against other Turno objects. Grafico only carries chart settings
''' with default label patterns, which report classes overwrite after construction.
''' </summary>
Public Class Hospital
    Public Property Value As Integer
    Public Property Text As String

    Public Sub New()

    End Sub

    Public Sub New(value As Integer, display As String)
        Me.Value = value
        Me.Text = display
    End Sub

    ''' <summary>
    ''' Loads into a throwaway ListBox from the DataWarehouse database and converts its items.
    ''' DestinoFetchAll makes the identical call but returns its own list instance.
    ''' </summary>
    Public Shared Function OrigemFetchAll() As ComponentModel.BindingList(Of Hospital)
        Dim lb As New ListBox
        BOHospital.CarregaListaAK1(lb, Nothing, 0, Nothing, eDatabases.DataWarehouse)

        'cria uma coleção de objetos Hospital e retorna
        Return PopulaBindingList(lb)
    End Function

    Public Shared Function DestinoFetchAll() As ComponentModel.BindingList(Of Hospital)
        Dim lb As New ListBox
        BOHospital.CarregaListaAK1(lb, Nothing, 0, Nothing, eDatabases.DataWarehouse)

        'cria uma coleção de objetos Hospital e retorna
        Return PopulaBindingList(lb)
    End Function

    ''' <summary>
    ''' Builds a new BindingList whose first entry is the placeholder Hospital with Value 0, so real
    ''' hospitals start at index 1. For example, two ListBox items give a list of three.
    ''' </summary>
    Public Shared Function PopulaBindingList(oList As ListBox) As ComponentModel.BindingList(Of Hospital)
        Dim ListItemCollection As New ComponentModel.BindingList(Of Hospital)
        'inclui primeira opção
        ListItemCollection.Add(New Hospital(0, "Selecione um hospital"))
        ' Every item must be a SyleNia.ListItem, otherwise the loop variable cast throws
        ' InvalidCastException.
        For Each li As SyleNia.ListItem In oList.Items
            ' CInt must succeed on every li.Value; if one value will not convert, it throws and no
            ' list is returned.
            ListItemCollection.Add(New Hospital(CInt(li.Value), li.Text))
        Next
        Return ListItemCollection
    End Function
End Class

Public Class Sexo

    Public Enum Tipos
        Masculino
        Feminino
        Todos
    End Enum

    Public Property Tipo As Tipos
    Public Property Display As String
    Public Property Value As String

    Public Sub New(tipo As Tipos, display As String, value As String)
        Me.Tipo = tipo
        Me.Display = display
        Me.Value = value
    End Sub

    Public Shared Function BuscaSexo(Valor As String)
        Dim v
        If Valor = "F" Then
            v = New Sexo(Tipos.Feminino, "Feminino", "F")
        ElseIf Valor = "M" Then
            v = New Sexo(Tipos.Masculino, "Masculino", "M")
        Else
            v = New Sexo(Tipos.Todos, "Todos", "")
        End If
        Return v
    End Function

    Public Shared Function FetchAll() As ComponentModel.BindingList(Of Sexo)
        Return New ComponentModel.BindingList(Of Sexo) _
           From {CType(BuscaSexo(""), Sexo),
                 CType(BuscaSexo("F"), Sexo),
                 CType(BuscaSexo("M"), Sexo)}
    End Function

End Class

Public Class Turno

    Public Property HoraMinima As Integer?

    Public Property HoraMaxima As Integer?

    Public Overridable ReadOnly Property Display As String
        Get
            If Not String.IsNullOrEmpty(Me.Value) Then
                Return String.Format("{0} hora(s)", Me.Value)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both bounds must have values, otherwise the result is Nothing. HoraMinima 8 and HoraMaxima
    ''' 12 give "8-12", which Display turns into "8-12 hora(s)".
    ''' </summary>
    Public Overridable ReadOnly Property Value As String
        Get
            Dim sb As New System.Text.StringBuilder
            If Not Me.HoraMinima.HasValue Or Not Me.HoraMaxima.HasValue Then
                Return Nothing
            End If
            If Me.HoraMinima.HasValue Then
                sb.Append(Me.HoraMinima.Value)
            Else
                sb.Append(0)
            End If
            sb.Append("-")
            If Me.HoraMaxima.HasValue Then
                sb.Append(Me.HoraMaxima.Value)
            Else
                sb.Append(0)
            End If
            Return sb.ToString
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me.Display
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True when this range clashes with another list entry: the same minimum, the same
    ''' maximum, this maximum not above this minimum, or an inclusive overlap. Turno does not
    ''' override Equals, so only this same object is skipped. Example: 8-12 against 12-18 gives 8
    ''' &lt;= 18 and 12 &lt;= 12, so touching ranges clash. A null or empty list gives False.
    ''' </summary>
    Public Function VerificaInterseccaoLista(listaTurnos As List(Of Turno)) As Boolean
        Dim intersecta As Boolean = False
        If listaTurnos IsNot Nothing AndAlso listaTurnos.Count > 0 Then
            'Roda na lista de turno, verificando o máximo e medio da minha referencia
            listaTurnos.ForEach(Sub(outroTurno As Turno)
                                    If Not Me.Equals(outroTurno) Then
                                        ' Return only ends this lambda call, not the function, so
                                        ' a turno lacking either bound yields False for the whole
                                        ' list.
                                        If Not Me.HoraMinima.HasValue Or Not Me.HoraMaxima.HasValue Then
                                            intersecta = False
                                            Return
                                        End If

                                        ' Or evaluates every operand, so each other turno needs
                                        ' both bounds set or .Value throws
                                        ' InvalidOperationException.
                                        If Me.HoraMinima.Value = outroTurno.HoraMinima.Value _
                                            Or outroTurno.HoraMaxima.Value = Me.HoraMaxima.Value _
                                            Or Me.HoraMaxima.Value <= Me.HoraMinima.Value _
                                            Or (Me.HoraMinima.Value <= outroTurno.HoraMaxima.Value _
                                                And outroTurno.HoraMinima.Value <= Me.HoraMaxima.Value) Then
                                            intersecta = True
                                        End If
                                    End If
                                End Sub)
        End If
        Return intersecta
    End Function

    ''' <summary>
    ''' Construtor personalizado para atender o requisito. Espera dois inteiros como string
    ''' </summary>
    ''' <param name="HoraMaxima">Máximo em formato String</param>
    ''' <param name="HoraMinima">Mínimo em formato string</param>
    ''' <remarks></remarks>
    Public Sub New(HoraMaxima As String, HoraMinima As String)
        ' Arguments come maximum first: New("12", "8") gives 8-12, while New("8", "12") throws the
        ' minimum-above-maximum error.
        Dim intMaxima, intMinima As Integer
        ' And, unlike AndAlso, runs both TryParse calls; if either fails, the integer error is
        ' raised.
        If Not (Integer.TryParse(HoraMaxima, intMaxima) And Integer.TryParse(HoraMinima, intMinima)) Then
            Throw New TurnoException("Os valores devem ser números inteiros.")
        End If
        If intMaxima < 0 Or intMinima < 0 Then
            Throw New TurnoException("Os valores devem ser maiores ou iguais a zero")
        End If
        If intMinima > intMaxima Then
            Throw New TurnoException("O valor mínimo não pode ser maior que o valor máximo")
        End If
        Me.HoraMaxima = intMaxima
        Me.HoraMinima = intMinima
    End Sub

    ''' <summary>
    ''' Checks an already filled Turno with the constructor's rules; a missing bound skips all
    ''' checks instead of throwing.
    ''' </summary>
    Public Sub Validade()
        If Not Me.HoraMinima.HasValue Then Exit Sub
        If Not Me.HoraMaxima.HasValue Then Exit Sub
        If Me.HoraMinima.Value < 0 Or Me.HoraMaxima.Value < 0 Then
            Throw New TurnoException("Os valores dem ser ser maiores ou iguais a zero")
        End If

        If Me.HoraMinima.Value > Me.HoraMaxima.Value Then
            Throw New TurnoException("O valor mínimo não pode ser maior que o valor máximo")
        End If
    End Sub

    Public Class TurnoException : Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Class

''' <summary>
''' Tipo is a DataVisualization SeriesChartType. The format strings use its #VALX, #VALY and
''' #PERCENT keywords, and {N00} shows a number without decimals.
''' </summary>
Public Class Grafico
    Public Property Tipo() As System.Windows.Forms.DataVisualization.Charting.SeriesChartType

    Public Property FormatacaoEixoX As String

    Public Property FormatacaoEixoY As String

    Public Property FormatacaoLegenda As String = "#VALX - #VALY{N00}"

    Public Property FormatacaoLabel As String = "#VALX - #VALY (#PERCENT)"

    Public Property FormatacaoLabelResidual As String = "#VALY (#PERCENT)"

    Public Property NomeEixoX As String = ""

    Public Property NomeEixoY As String = ""

    Public Property MostrarLegenda As Boolean

    Public Property ValorIntervaloX As Double

    Public Property RelatorioEmMinutos As Boolean

End Class
