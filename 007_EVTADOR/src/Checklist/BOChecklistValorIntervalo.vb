' Holds one numeric answer range for a checklist question, stored as optional lower and upper
' bounds that may each be open or closed. Intervalo renders the bounds as a short text.
' ChecklistQuestao returns the parent question and keeps it cached until the question code
' changes. Salva requires the question code and the Conforme flag, and it accepts only a parent
' question of type Numero. Loading, listing, saving and removing are passed to
' DBChecklistValorIntervalo with an optional transaction.
Option Explicit On

Namespace Checklist
    Public Class BOChecklistValorIntervalo
        Protected Friend _Conforme As System.Nullable(Of Boolean)
        Protected Friend _CodChecklistQuestao As System.Nullable(Of Int32)
        Protected Friend _CodChecklistValorIntervalo As System.Nullable(Of Int32)
        ''' <summary>
        ''' Cached parent question served by ChecklistQuestao and brought back in step with
        ''' _CodChecklistQuestao on each read.
        ''' </summary>
        Protected Friend _refCodChecklistQuestao As BOChecklistQuestao
        Protected Friend _Orientacao As String
        ''' <summary>
        ''' The four bounds are independent. Nothing here stops both the open and the closed form of
        ''' one side being set, and in that case Intervalo shows only the open one.
        ''' </summary>
        Protected Friend _MaiorAberto As System.Nullable(Of System.Decimal)
        Protected Friend _MaiorFechado As System.Nullable(Of System.Decimal)
        Protected Friend _MenorAberto As System.Nullable(Of System.Decimal)
        Protected Friend _MenorFechado As System.Nullable(Of System.Decimal)
        Protected Friend _Tstamp As System.Nullable(Of Int32)

        Public Property Conforme() As System.Nullable(Of Boolean)
            Get
                Return _Conforme
            End Get
            Set(ByVal Value As System.Nullable(Of Boolean))
                _Conforme = Value
            End Set
        End Property
        Public Property CodChecklistQuestao() As System.Nullable(Of Int32)
            Get
                Return _CodChecklistQuestao
            End Get
            Set(ByVal Value As System.Nullable(Of Int32))
                _CodChecklistQuestao = Value
            End Set
        End Property
        Public Property CodChecklistValorIntervalo() As System.Nullable(Of Int32)
            Get
                Return _CodChecklistValorIntervalo
            End Get
            Set(ByVal Value As System.Nullable(Of Int32))
                _CodChecklistValorIntervalo = Value
            End Set
        End Property
        ''' <summary>
        ''' Reloads the cached question when there is no cache, when either side has no code, or
        ''' when the codes differ. For example, a cache holding question 5 while
        ''' _CodChecklistQuestao is 7 is reloaded with 7 into the same instance. With no code on
        ''' this record it returns a fresh empty question.
        ''' </summary>
        Public ReadOnly Property ChecklistQuestao() As BOChecklistQuestao
            Get
                Dim bNovo As Boolean = False

                If _refCodChecklistQuestao Is Nothing Then
                    _refCodChecklistQuestao = New BOChecklistQuestao()
                    bNovo = True
                End If

                ' And, unlike AndAlso, evaluates both sides, which is harmless here because each
                ' side only reads HasValue or a Boolean.
                If Not bNovo And Not _CodChecklistQuestao.HasValue Then
                    bNovo = True
                End If
                If Not bNovo And Not _refCodChecklistQuestao.CodChecklistQuestao.HasValue Then
                    bNovo = True
                End If
                If Not bNovo Then
                    ' This is reached only when both codes have values, so the .Value reads cannot
                    ' throw.
                    If _refCodChecklistQuestao.CodChecklistQuestao.Value <> _CodChecklistQuestao.Value Then
                        bNovo = True
                    End If
                End If

                If bNovo Then
                    If Not (_CodChecklistQuestao.HasValue) Then
                        _refCodChecklistQuestao = New BOChecklistQuestao()
                    Else
                        ' This load runs without a transaction even when the caller is inside one.
                        _refCodChecklistQuestao.Carrega(_CodChecklistQuestao.Value)
                    End If
                End If

                Return _refCodChecklistQuestao
            End Get
        End Property
        Public Property Orientacao() As String
            Get
                Return _Orientacao
            End Get
            Set(ByVal Value As String)
                ' Nothing passes because Value?.Length is Nothing; 200 characters are accepted and
                ' 201 throw.
                If Value?.Length > 200 Then
                    Throw New ApplicationException($"Orientação só pode aceitar valores de até 200 caracteres. O valor '{Value}' não é válido.")
                End If
                _Orientacao = Value
            End Set
        End Property
        Public Property MaiorAberto() As System.Nullable(Of System.Decimal)
            Get
                Return _MaiorAberto
            End Get
            Set(ByVal Value As System.Nullable(Of System.Decimal))
                _MaiorAberto = Value
            End Set
        End Property
        Public Property MaiorFechado() As System.Nullable(Of System.Decimal)
            Get
                Return _MaiorFechado
            End Get
            Set(ByVal Value As System.Nullable(Of System.Decimal))
                _MaiorFechado = Value
            End Set
        End Property
        Public Property MenorAberto() As System.Nullable(Of System.Decimal)
            Get
                Return _MenorAberto
            End Get
            Set(ByVal Value As System.Nullable(Of System.Decimal))
                _MenorAberto = Value
            End Set
        End Property
        Public Property MenorFechado() As System.Nullable(Of System.Decimal)
            Get
                Return _MenorFechado
            End Get
            Set(ByVal Value As System.Nullable(Of System.Decimal))
                _MenorFechado = Value
            End Set
        End Property
        Public Property Tstamp() As System.Nullable(Of Int32)
            Get
                Return _Tstamp
            End Get
            Set(ByVal Value As System.Nullable(Of Int32))
                _Tstamp = Value
            End Set
        End Property

        ''' <summary>
        ''' The lower-bound text comes from the Maior pair and the upper-bound text from the Menor
        ''' pair, and in each pair the open bound wins if both are set. For example, MaiorFechado 10
        ''' with MenorAberto 20 gives "&gt;=" plus the text of 10, a space, then "&lt;" plus the
        ''' text of 20. MenorFechado 5 alone gives "&lt;=" plus the text of 5.
        ''' </summary>
        Public ReadOnly Property Intervalo() As String
            Get
                Dim sIntervalo As String = String.Empty

                If Me.MaiorAberto.HasValue Then
                    sIntervalo = $">{BOMisc.Texto(Me.MaiorAberto)}"
                ElseIf Me.MaiorFechado.HasValue Then
                    sIntervalo = $">={BOMisc.Texto(Me.MaiorFechado)}"
                End If

                If Me.MenorAberto.HasValue Then
                    ' The space is added only after an existing lower bound, so a range with only
                    ' an upper bound has no leading space.
                    If sIntervalo.Length > 0 Then
                        sIntervalo = $"{sIntervalo} "
                    End If

                    sIntervalo = $"{sIntervalo}<{BOMisc.Texto(Me.MenorAberto)}"

                ElseIf Me.MenorFechado.HasValue Then
                    If sIntervalo.Length > 0 Then
                        sIntervalo = $"{sIntervalo} "
                    End If

                    sIntervalo = $"{sIntervalo}<={BOMisc.Texto(Me.MenorFechado)}"
                End If

                ' When all four bounds are empty, the text becomes the localized label under the
                ' wQualquerValor key.
                If Not Me.MenorAberto.HasValue AndAlso Not Me.MenorFechado.HasValue AndAlso Not Me.MaiorAberto.HasValue AndAlso Not Me.MaiorFechado.HasValue Then
                    sIntervalo = TeldeRex.ML.Valor("wQualquerValor")
                End If

                Return sIntervalo
            End Get
        End Property

        Protected Sub ZeraObjeto()
            _Conforme = Nothing
            _CodChecklistQuestao = Nothing
            _CodChecklistValorIntervalo = Nothing
            _refCodChecklistQuestao = Nothing
            _MaiorAberto = Nothing
            _MaiorFechado = Nothing
            _MenorAberto = Nothing
            _MenorFechado = Nothing
            ' Orientacao is reset to an empty string, not to Nothing.
            _Orientacao = String.Empty
            _Tstamp = Nothing
        End Sub
        Public Function Carrega(CodChecklistValorIntervalo As System.Int32, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBChecklistValorIntervalo.Carrega(Me, CodChecklistValorIntervalo, Trans)
        End Function
        ''' <summary>
        ''' The alternate key is the question code plus all four bounds, and each bound may be
        ''' Nothing.
        ''' </summary>
        Public Function CarregaAK1(CodChecklistQuestao As System.Int32, MaiorAberto As System.Nullable(Of System.Decimal), MaiorFechado As System.Nullable(Of System.Decimal), MenorAberto As System.Nullable(Of System.Decimal), MenorFechado As System.Nullable(Of System.Decimal), Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBChecklistValorIntervalo.CarregaAK1(Me, CodChecklistQuestao, MaiorAberto, MaiorFechado, MenorAberto, MenorFechado, Trans)
        End Function

        Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistValorIntervalo, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
            DBChecklistValorIntervalo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
        End Sub
        Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistValorIntervalo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
            DBChecklistValorIntervalo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
        End Sub
        Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistValorIntervalo, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistValorIntervalo()
            Return DBChecklistValorIntervalo.CarregaArray(Filtro, nMaxReg, Trans)
        End Function
        ''' <summary>
        ''' The checks run before the write: first the required code and Conforme, then the parent
        ''' question must load within the same transaction and be of type Numero.
        ''' </summary>
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)

            If Not _CodChecklistQuestao.HasValue Then
                Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistValoresListasColCodChecklistQuestao")}: Campo obrigatório não preenchido.")
            End If
            If Not _Conforme.HasValue Then
                Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistValoresListasColConforme")}: Campo obrigatório não preenchido.")
            End If

            Dim oChecklistQuestao As New BOChecklistQuestao
            ' OrElse skips the type test when the load fails; a question with no type is compared
            ' using the enum's default value.
            If Not oChecklistQuestao.Carrega(_CodChecklistQuestao, Trans) OrElse oChecklistQuestao.TipoQuestao.GetValueOrDefault <> Checklist.eChecklistTipoQuestao.Numero Then
                Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistValoresListasColCodChecklistQuestao")}: Associação inválida.")
            End If

            DBChecklistValorIntervalo.Salva(Me, Trans)
        End Sub
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            ' Both the code and the timestamp must be present; if either is missing the same
            ' message is shown.
            If Not _CodChecklistValorIntervalo.HasValue Then
                Throw New ApplicationException($"Este {TeldeRex.ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
            End If
            If Not _Tstamp.HasValue Then
                Throw New ApplicationException($"Este {TeldeRex.ML.Valor("TabCHECKLIST_VALORES_INTERVALOSSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
            End If
            DBChecklistValorIntervalo.Remove(Me, Trans)
        End Sub
    End Class
End Namespace
