' Holds the filter settings for report queries and the small value types that feed them.
' FiltroReports carries the database choice, text filters, date and location lists, and the
' age-range and shift lists that the UI binds to. FaixaEtaria models an integer range: its Value
' string "min-max" is what FaixaEtariaList passes on, and its Display is the label users see.
' FaixaDeTempo reuses the same pair but labels it in seconds. DiaSemana and Hora build fixed
' BindingLists for day and hour pickers.
Imports SyleNia
Public Class FiltroReports
    Public Property UseDB As eDatabases = eDatabases.DataWarehouse
    Public Property ExibicaoTipoEquipe As eTipoDadosConsultaSaphReportsExibicaoTipoEquipe = eTipoDadosConsultaSaphReportsExibicaoTipoEquipe.NaoDefinido
    Public Property FiltroTipoSocorroPai As String = String.Empty
    Public Property FiltroTipoSocorroFilho As String = String.Empty
    Public Property FiltroCID10 As String = String.Empty
    Public Property FiltroHoras As String = String.Empty
    Public Property FiltroDiasdaSemana As String = String.Empty
    Public Property FiltroEquipes As String = String.Empty
    ''' <summary>
    ''' FiltroDatas and FiltroLocais start as Nothing rather than empty lists, so readers must test
    ''' for Nothing before iterating.
    ''' </summary>
    Public Property FiltroDatas As List(Of DataReports) = Nothing
    Public Property FiltroLocais As List(Of LocaisReports) = Nothing

    Public Property LimiteAgrupamento As Double
    Public Property LoadRaw As Boolean
    Public Property TipoDadosConsulta As eTipoDadosConsultaSaphReports
    Public Property CarregaDTVerificaMigracao As Boolean = False
    Public Property Trans As Object = Nothing
    Public Property Cod As Integer = 0
    Public Property UltimaConsulta As Integer
    Public Property NumeroDias As Integer
    Public Property TipoEquipe As Nullable(Of Integer)
    Public Property TipoClienteCod As Nullable(Of Integer)
    Public Property HospitalOrigem As Hospital
    Public Property HospitalDestino As Hospital
    Public Property Sexo As Sexo
    Public Property Descricao As String = String.Empty
    Public Property FaixaEtaria As String = String.Empty
    Public Property Servicos As String = String.Empty
    Public Property Titulo As String = String.Empty
    Public Property DataInicio As Nullable(Of Date) = Nothing
    Public Property DataFim As Nullable(Of Date) = Nothing
    Public Property MargemDeConfianca As MargemDeConfianca
    Public Property ListaFaixaEtarias As System.ComponentModel.BindingList(Of FaixaEtaria)
    Public Property ListaTurnos As System.ComponentModel.BindingList(Of Turno)
    ''' <summary>
    ''' Unlike the other list properties, this one is created empty, so it is not Nothing unless a
    ''' caller assigns Nothing.
    ''' </summary>
    Public Property FaixaDeTempo As New List(Of String)
    Public Property TipoSocorroCID As Relatorio.TipoClientesRelatorio
    ''' <summary>
    ''' These backing fields are written by the setters and overwritten by the getters below
    ''' whenever the bound lists supply values.
    ''' </summary>
    Private _lFaixaEtaria As List(Of String) = Nothing
    Private _lTurnos As List(Of String) = Nothing

    ''' <summary>
    ''' Maps the bound age ranges to their Value strings and drops entries whose Value is Nothing
    ''' because a bound is missing. For example, ranges 0-10 and 11-20 yield {"0-10", "11-20"}. It
    ''' returns Nothing, not an empty list, when ListaFaixaEtarias is unset.
    ''' </summary>
    Public ReadOnly Property FiaxaEtariaValueList As List(Of String)
        Get
            If Not Me.ListaFaixaEtarias Is Nothing Then
                Return Me.ListaFaixaEtarias.Where(Function(fe) fe.Value IsNot Nothing).Select(Function(fe) fe.Value).ToList
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each read rebuilds _lFaixaEtaria from FiaxaEtariaValueList when that list has at least one
    ''' entry, replacing any list assigned through the setter. Otherwise the last assigned list, or
    ''' Nothing, is returned unchanged.
    ''' </summary>
    Public Property FaixaEtariaList() As List(Of String)

        Get
            If (Not Me.FiaxaEtariaValueList Is Nothing AndAlso Me.FiaxaEtariaValueList.Count > 0) Then
                Me._lFaixaEtaria = New List(Of String)
                Me._lFaixaEtaria.AddRange(Me.FiaxaEtariaValueList)
            End If
            Return Me._lFaixaEtaria
        End Get
        Set(ByVal value As List(Of String))
            Me._lFaixaEtaria = value
        End Set
    End Property

    ''' <summary>
    ''' Works the same way as FiaxaEtariaValueList, but over the bound shifts.
    ''' </summary>
    Public ReadOnly Property TurnoValueList As List(Of String)
        Get
            If Not Me.ListaTurnos Is Nothing Then
                Return Me.ListaTurnos.Where(Function(oTurno) oTurno.Value IsNot Nothing).Select(Function(oTurno) oTurno.Value).ToList
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' This getter rebuilds whenever ListaTurnos is set, even if no Value survives. An assigned
    ''' list is therefore replaced as soon as ListaTurnos is non-null, possibly by an empty list.
    ''' </summary>
    Public Property TurnoList() As List(Of String)

        Get
            If (Not Me.TurnoValueList Is Nothing) Then
                Me._lTurnos = New List(Of String)
                Me._lTurnos.AddRange(Me.TurnoValueList)
            End If
            Return Me._lTurnos
        End Get
        Set(ByVal value As List(Of String))
            Me._lTurnos = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to False rather than Nothing, so "no value chosen" and "explicitly false" read the
    ''' same.
    ''' </summary>
    Public Property TipoSocorroFilho As Nullable(Of Boolean) = False
    Public Property SubFiltroCodCID10 As Nullable(Of Integer)
    Public Property SubFiltroSexo As String
    Public Property SubFiltroFaixaEtaria As String
End Class

Public Class DiaSemana
    Public Property Tipo As Integer
    Public Property Display As String
    Public Property Value As String
    Public Sub New(tipo As Integer, display As String, value As String)
        Me.Tipo = tipo
        Me.Display = display
        Me.Value = value
    End Sub
    ''' <summary>
    ''' Tipo and Value number the days 1 (Domingo) to 7 (Sábado). Each call returns a new list, so
    ''' one bound control's edits do not reach another.
    ''' </summary>
    Public Shared Function FetchAll() As System.ComponentModel.BindingList(Of DiaSemana)
        Return New System.ComponentModel.BindingList(Of DiaSemana) From {
            New DiaSemana(1, "Domingo", "1"),
            New DiaSemana(2, "Segunda-Feira", "2"),
            New DiaSemana(3, "Terça-Feira", "3"),
            New DiaSemana(4, "Quarta-Feira", "4"),
            New DiaSemana(5, "Quinta-Feira", "5"),
            New DiaSemana(6, "Sexta-Feira", "6"),
            New DiaSemana(7, "Sábado", "7")
        }
    End Function
End Class

Public Class FaixaDeTempo
    Inherits FaixaEtaria

    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Arguments go maximum first, then minimum, and are validated by the base constructor.
    ''' </summary>
    Public Sub New(idadeMaxima As String, idadeMinima As String)
        MyBase.New(idadeMaxima, idadeMinima)

    End Sub

    ''' <summary>
    ''' With IdadeMinima 5 and IdadeMaxima 30 this gives "5-30 segundos". A missing bound formats as
    ''' an empty string, so only 30 set gives "-30 segundos".
    ''' </summary>
    Public Overrides ReadOnly Property Display As String
        Get
            Return String.Format("{0}-{1} segundos", Me.IdadeMinima.ToString, Me.IdadeMaxima.ToString)
        End Get
    End Property
End Class

Public Class FaixaEtaria

    Public Property IdadeMinima As Int32?
    Public Property IdadeMaxima As Int32?

    ''' <summary>
    ''' Decrição que vai aparecer na View e nos Reports
    ''' </summary>
    Public Overridable ReadOnly Property Display As String
        Get
            ' Wraps Value as a label: "18-65" becomes "18-65 ano(s)". When Value is Nothing the
            ' label is empty.
            If Not String.IsNullOrEmpty(Me.Value) Then
                Return String.Format("{0} ano(s)", Me.Value)
            Else
                Return String.Empty
            End If

        End Get
    End Property

    ''' <summary>
    ''' Valor que se representa a FaixaEtaria para intervalo na consulta de dados na Base
    ''' </summary>
    Public Overridable ReadOnly Property Value() As String
        Get
            Dim str As New System.Text.StringBuilder
            ' Value needs both bounds set. For IdadeMinima 18 and IdadeMaxima 65 the builder
            ' produces "18-65".
            If Me.IdadeMinima.HasValue = False Or Me.IdadeMaxima.HasValue = False Then
                Return Nothing
            End If
            If Me.IdadeMinima.HasValue Then
                str.Append(Me.IdadeMinima.Value)
            Else
                str.Append(0)
            End If
            str.Append("-")
            If Me.IdadeMaxima.HasValue Then
                str.Append(Me.IdadeMaxima.Value)
            Else
                str.Append(200)
            End If
            Return str.ToString
        End Get
    End Property

    ''' <summary>
    ''' Returning Display lets list controls that call ToString show the label.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Display
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Walks every range in the list except this instance. Because Equals is not overridden here,
    ''' that comparison is by reference. The flag becomes True on an equal minimum, an equal
    ''' maximum, this range having maximum &lt;= minimum, or an inclusive overlap. For example,
    ''' 10-20 against 20-30 counts, since 10 &lt;= 30 and 20 &lt;= 20. Once True, the flag stays
    ''' True for later items. A Nothing or empty list returns False.
    ''' </summary>
    Public Function VerificaInterseccaoLista(listaFaixas As List(Of FaixaEtaria)) As Boolean
        Dim flgRetorno As Boolean = False
        If listaFaixas IsNot Nothing AndAlso listaFaixas.Count > 0 Then
            listaFaixas.ForEach(Sub(x)
                                    If Not Me.Equals(x) Then
                                        ' If this range lacks a bound, the flag is reset to False
                                        ' on every iteration. Entries in the list must have both
                                        ' bounds, because .Value on an empty Nullable throws
                                        ' InvalidOperationException.
                                        If Me.IdadeMinima.HasValue = False Or Me.IdadeMaxima.HasValue = False Then
                                            flgRetorno = False
                                        Else
                                            If Me.IdadeMinima.Value = x.IdadeMinima.Value Then
                                                flgRetorno = True
                                            End If
                                            If x.IdadeMaxima.Value = Me.IdadeMaxima.Value Then
                                                flgRetorno = True
                                            End If

                                            If Me.IdadeMaxima.Value <= Me.IdadeMinima.Value Then
                                                flgRetorno = True
                                            End If

                                            If Me.IdadeMinima.Value <= x.IdadeMaxima.Value AndAlso x.IdadeMinima.Value <= Me.IdadeMaxima.Value Then
                                                flgRetorno = True
                                            End If
                                        End If
                                    End If
                                End Sub)
        End If
        Return flgRetorno
    End Function

    ''' <summary>
    ''' Returns False when the other range lacks a bound and True for identical bounds. Otherwise
    ''' two ranges intersect unless one ends at or before the other starts, so 10-20 and 20-30 do
    ''' not intersect here.
    ''' </summary>
    Private Function VerificaInterseccao(faixa2 As FaixaEtaria) As Boolean
        Dim flgRetorno As Boolean = False

        If faixa2.IdadeMinima Is Nothing Or faixa2.IdadeMaxima Is Nothing Then
            Return flgRetorno
        End If

        If Me.IdadeMinima = faixa2.IdadeMinima _
            AndAlso faixa2.IdadeMaxima = Me.IdadeMaxima Then
            Return True
        End If

        Dim flgIguais, flgRetorno1, flgRetorno2 As Nullable(Of Boolean)

        flgIguais = (Me.IdadeMaxima <= faixa2.IdadeMinima)
        flgRetorno1 = Me.IdadeMinima >= faixa2.IdadeMaxima

        flgRetorno2 = flgIguais OrElse flgRetorno1

        ' These Nullable comparisons give Nothing when this range lacks a bound. If treats Nothing
        ' as False, so that case takes the Else branch and reports an intersection.
        If flgRetorno2 Then
            flgRetorno = False
        Else
            flgRetorno = True
        End If

        Return flgRetorno
    End Function

    ''' <summary>
    ''' Parses both strings as Int32 and throws FaixaEtariaException for non-integers, negatives, or
    ''' a minimum above the maximum. ("65", "18") builds 18-65, ("18", "65") throws, and equal
    ''' bounds such as ("5", "5") are accepted.
    ''' </summary>
    Public Sub New(idadeMaxima As String, idadeMinima As String)
        Dim iMaxima As Int32
        Dim iMinima As Int32
        If Int32.TryParse(idadeMaxima, iMaxima) = False Then
            Throw New FaixaEtariaException("Os valores devem ser números inteiros.")

        End If
        If Int32.TryParse(idadeMinima, iMinima) = False Then
            Throw New FaixaEtariaException("Os valores devem ser números inteiros.")

        End If

        If iMaxima < 0 Or iMinima < 0 Then
            Throw New FaixaEtariaException("Os valores devem ser maiores ou iguais a zero")
        End If

        If iMinima > iMaxima Then
            Throw New FaixaEtariaException("O valor mínimo não pode ser maior que o valor máximo")

        End If

        Me.IdadeMaxima = iMaxima
        Me.IdadeMinima = iMinima

    End Sub

    ''' <summary>
    ''' Checks ranges whose bounds were set through the properties rather than the constructor. A
    ''' missing bound makes each comparison Nothing, and Nothing = True is not True, so such ranges
    ''' pass without an exception.
    ''' </summary>
    Public Sub Validade()
        Dim flgRetorno As Nullable(Of Boolean) = (Me.IdadeMinima < 0 _
                                     OrElse Me.IdadeMaxima < 0)
        If flgRetorno = True Then
            Throw New FaixaEtariaException("Os valores dem ser ser maiores ou iguais a zero")
        End If
        flgRetorno = Me.IdadeMinima > Me.IdadeMaxima
        If flgRetorno = True Then
            Throw New FaixaEtariaException("O valor mínimo não pode ser maior que o valor máximo")
        End If
    End Sub

    ''' <summary>
    ''' Carries the validation messages raised by the constructor and by Validade, so callers can
    ''' catch range errors separately from other exceptions.
    ''' </summary>
    Public Class FaixaEtariaException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Class

Public Class Hora
    Public Property Tipo As Integer
    Public Property Display As String
    Public Property Value As String

    Public Sub New(tipo As Integer, display As String, value As String)
        Me.Tipo = tipo
        Me.Display = display
        Me.Value = value
    End Sub
    ''' <summary>
    ''' Builds 24 entries for hours 0 through 23, with two-digit Display and Value strings such as
    ''' "07". A new list is returned on each call.
    ''' </summary>
    Public Shared Function FetchAll() As System.ComponentModel.BindingList(Of Hora)
        Return New System.ComponentModel.BindingList(Of Hora) From {
            New Hora(0, "00", "00"),
            New Hora(1, "01", "01"),
            New Hora(2, "02", "02"),
            New Hora(3, "03", "03"),
            New Hora(4, "04", "04"),
            New Hora(5, "05", "05"),
            New Hora(6, "06", "06"),
            New Hora(7, "07", "07"),
            New Hora(8, "08", "08"),
            New Hora(9, "09", "09"),
            New Hora(10, "10", "10"),
            New Hora(11, "11", "11"),
            New Hora(12, "12", "12"),
            New Hora(13, "13", "13"),
            New Hora(14, "14", "14"),
            New Hora(15, "15", "15"),
            New Hora(16, "16", "16"),
            New Hora(17, "17", "17"),
            New Hora(18, "18", "18"),
            New Hora(19, "19", "19"),
            New Hora(20, "20", "20"),
            New Hora(21, "21", "21"),
            New Hora(22, "22", "22"),
            New Hora(23, "23", "23")
            }
    End Function
End Class
