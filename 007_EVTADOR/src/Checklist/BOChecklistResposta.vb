' Business object for one answer to a checklist question inside an evaluation group. Public
' properties wrap Protected Friend fields that DBChecklistResposta fills and persists, and the
' text setters enforce maximum lengths with messages whose labels come from Valor resource keys.
' The referenced question and group are loaded lazily and reloaded whenever their code no longer
' matches the cached object. AvaliaResposta reads the question type, normalizes the stored answer
' in place and sets Conforme, RegraNaoConforme and the guidance text from the configured numeric
' ranges or list values. Salva and Remove check required keys before handing the object to the
' data layer.
Imports System.ComponentModel
Imports EVTADOR.Helpers
Imports TeldeRex.ML

Namespace Checklist
    Public Class BOChecklistResposta

        ''' <summary>
        ''' Protected Friend lets the data layer in the same assembly write these directly, which
        ''' does not run the setters' length checks.
        ''' </summary>
        Protected Friend _CodChecklistQuestao As Integer?
        Protected Friend _CodChecklistResposta As Integer?
        Protected Friend _CodChecklistAvaliacaoGrupo As Integer?
        Protected Friend _refCodChecklistQuestao As BOChecklistQuestao
        Protected Friend _refCodChecklistAvaliacaoGrupo As BOChecklistAvaliacaoGrupo
        Protected Friend _Conforme As Boolean?
        Protected Friend _Comentario As String
        Protected Friend _RegraNaoConforme As String
        Protected Friend _RespostaData As Date?
        Protected Friend _RespostaNumero As Decimal?
        Protected Friend _RespostaTexto As String
        ''' <summary>
        ''' Remove refuses to run while this is Nothing, treating the record as not yet saved.
        ''' </summary>
        Protected Friend _Tstamp As Integer?

        Public Property CodChecklistQuestao As Integer?
            Get
                Return _CodChecklistQuestao
            End Get
            Set(value As Integer?)
                _CodChecklistQuestao = value
            End Set
        End Property

        Public Property CodChecklistResposta As Integer?
            Get
                Return _CodChecklistResposta
            End Get
            Set(value As Integer?)
                _CodChecklistResposta = value
            End Set
        End Property

        Public Property CodChecklistAvaliacaoGrupo As Integer?
            Get
                Return _CodChecklistAvaliacaoGrupo
            End Get
            Set(value As Integer?)
                _CodChecklistAvaliacaoGrupo = value
            End Set
        End Property

        Public ReadOnly Property ChecklistQuestao As BOChecklistQuestao
            Get
                ' Reloads when there is no cached object, no code, a cached object without a code,
                ' or a cached code that differs; for example, after the code changes from 5 to 7
                ' the next read loads 7.
                Dim recarrega As Boolean = False
                If _refCodChecklistQuestao Is Nothing Then
                    _refCodChecklistQuestao = New BOChecklistQuestao
                    recarrega = True
                End If
                If Not recarrega And Not _CodChecklistQuestao.HasValue Then
                    recarrega = True
                End If
                If Not recarrega And Not _refCodChecklistQuestao.CodChecklistQuestao.HasValue Then
                    recarrega = True
                End If
                If Not recarrega Then
                    If _refCodChecklistQuestao.CodChecklistQuestao.Value <> _CodChecklistQuestao.Value Then
                        recarrega = True
                    End If
                End If
                If recarrega Then
                    ' With no code the result is a fresh empty question, never Nothing.
                    If Not _CodChecklistQuestao.HasValue Then
                        _refCodChecklistQuestao = New BOChecklistQuestao
                    Else
                        ' Loads into the existing instance, so references handed out earlier also
                        ' see the newly loaded data.
                        _refCodChecklistQuestao.Carrega(_CodChecklistQuestao.Value, Nothing)
                    End If
                End If
                Return _refCodChecklistQuestao
            End Get
        End Property

        ''' <summary>
        ''' Same reload rules as ChecklistQuestao, applied to the evaluation group code.
        ''' </summary>
        Public ReadOnly Property ChecklistAvaliacaoGrupo As BOChecklistAvaliacaoGrupo
            Get
                Dim recarrega As Boolean = False
                If _refCodChecklistAvaliacaoGrupo Is Nothing Then
                    _refCodChecklistAvaliacaoGrupo = New BOChecklistAvaliacaoGrupo
                    recarrega = True
                End If
                If Not recarrega And Not _CodChecklistAvaliacaoGrupo.HasValue Then
                    recarrega = True
                End If
                If Not recarrega And Not _refCodChecklistAvaliacaoGrupo.CodChecklistAvaliacaoGrupo.HasValue Then
                    recarrega = True
                End If
                If Not recarrega Then
                    If _refCodChecklistAvaliacaoGrupo.CodChecklistAvaliacaoGrupo.Value <> _CodChecklistAvaliacaoGrupo.Value Then
                        recarrega = True
                    End If
                End If
                If recarrega Then
                    If Not _CodChecklistAvaliacaoGrupo.HasValue Then
                        _refCodChecklistAvaliacaoGrupo = New BOChecklistAvaliacaoGrupo
                    Else
                        _refCodChecklistAvaliacaoGrupo.Carrega(_CodChecklistAvaliacaoGrupo.Value, Nothing)
                    End If
                End If
                Return _refCodChecklistAvaliacaoGrupo
            End Get
        End Property

        Public Property Conforme As Boolean?
            Get
                Return _Conforme
            End Get
            Set(value As Boolean?)
                _Conforme = value
            End Set
        End Property

        Public Property Comentario As String
            Get
                Return _Comentario
            End Get
            Set(value As String)
                ' Nothing passes because value?.Length is Nothing and the comparison is not True;
                ' only strings over 100 characters are rejected.
                If value?.Length > 100 Then Throw New ApplicationException($"{Valor("frmChecklistRespostasGruposColComentario")} só pode aceitar valores de até 100 caracteres. O valor '{value}' não é válido.")
                _Comentario = value
            End Set
        End Property

        Public Property RegraNaoConforme As String
            Get
                Return _RegraNaoConforme
            End Get
            Set(value As String)
                ' Limit here is 200 characters; Nothing is accepted as above.
                If value?.Length > 200 Then Throw New ApplicationException($"{Valor("frmChecklistRespostasGruposColRegraNaoConforme")} só pode aceitar valores de até 200 caracteres. O valor '{value}' não é válido.")
                _RegraNaoConforme = value
            End Set
        End Property

        Public Property RespostaData As Date?
            Get
                Return _RespostaData
            End Get
            Set(value As Date?)
                _RespostaData = value
            End Set
        End Property

        Public Property RespostaNumero As Decimal?
            Get
                Return _RespostaNumero
            End Get
            Set(value As Decimal?)
                _RespostaNumero = value
            End Set
        End Property

        Public Property RespostaTexto As String
            Get
                Return _RespostaTexto
            End Get
            Set(value As String)
                ' Limit here is 4000 characters; Nothing is accepted.
                If value?.Length > 4000 Then Throw New ApplicationException($"{Valor("frmChecklistRespostasGruposColRespostaTexto")} só pode aceitar valores de até 4000 caracteres. O valor '{value}' não é válido.")
                _RespostaTexto = value
            End Set
        End Property

        Public Property Tstamp As Integer?
            Get
                Return _Tstamp
            End Get
            Set(value As Integer?)
                _Tstamp = value
            End Set
        End Property

        ''' <summary>
        ''' Text fields go back to empty strings rather than Nothing, and the cached references are
        ''' dropped so the next read loads them again.
        ''' </summary>
        Protected Sub ZeraObjeto()
            _CodChecklistQuestao = Nothing
            _CodChecklistResposta = Nothing
            _CodChecklistAvaliacaoGrupo = Nothing
            _Conforme = Nothing
            _Comentario = String.Empty
            _RegraNaoConforme = String.Empty
            _RespostaData = Nothing
            _RespostaNumero = Nothing
            _RespostaTexto = String.Empty
            _refCodChecklistQuestao = Nothing
            _refCodChecklistAvaliacaoGrupo = Nothing
            _Tstamp = Nothing
        End Sub

        Public Function Carrega(CodChecklistResposta As Integer, Optional Trans As Object = Nothing) As Boolean
            Return DBChecklistResposta.Carrega(Me, CodChecklistResposta, Trans)
        End Function

        ''' <summary>
        ''' Loads by the alternate key formed by the group and question pair.
        ''' </summary>
        Public Function CarregaAK1(CodChecklistAvaliacaoGrupo As Integer, CodChecklistQuestao As Integer, Optional Trans As Object = Nothing) As Boolean
            Return DBChecklistResposta.CarregaAK1(Me, CodChecklistAvaliacaoGrupo, CodChecklistQuestao, Trans)
        End Function

        ''' <summary>
        ''' Same as CarregaListaAK1Excecao with no exception list.
        ''' </summary>
        Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroChecklistResposta, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing)
            DBChecklistResposta.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
        End Sub

        Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroChecklistResposta, oExceptionList As Object, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing)
            DBChecklistResposta.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
        End Sub

        Public Shared Function CarregaArray(Filtro As FiltroChecklistResposta, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing) As BOChecklistResposta()
            Return DBChecklistResposta.CarregaArray(Filtro, nMaxReg, Trans)
        End Function

        Public Sub Salva(Optional Trans As Object = Nothing)
            ' Group and question codes are required; the answer's own code is not checked here.
            If Not _CodChecklistAvaliacaoGrupo.HasValue Then Throw New ApplicationException($"{Valor("frmChecklistRespostasColCodChecklistAvaliacaoGrupo")}: Campo obrigatório não preenchido.")
            If Not _CodChecklistQuestao.HasValue Then Throw New ApplicationException($"{Valor("frmChecklistRespostasColCodChecklistQuestao")}: Campo obrigatório não preenchido.")
            DBChecklistResposta.Salva(Me, Trans)
        End Sub

        Public Sub Remove(Optional Trans As Object = Nothing)
            ' Both the key and Tstamp must be present before removal is attempted.
            If Not _CodChecklistResposta.HasValue Then Throw New ApplicationException($"Este {Valor("TabCHECKLIST_RESPOSTASSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
            If Not _Tstamp.HasValue Then Throw New ApplicationException($"Este {Valor("TabCHECKLIST_RESPOSTASSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
            DBChecklistResposta.Remove(Me, Trans)
        End Sub


        ''' <summary>
        ''' Returns False only when the answer cannot be accepted: text longer than the question's
        ''' limit, or a selection value not configured for the question. Otherwise it returns True,
        ''' including for Midia and any type without a case. Orientacao is cleared first and filled
        ''' only with the guidance of a non-conforming range or option.
        ''' </summary>
        Public Function AvaliaResposta(ByRef Orientacao As String) As Boolean
            Orientacao = String.Empty

            If Not CodChecklistQuestao.HasValue Then Throw New ApplicationException("Avaliação da resposta: Questão não definida.")
            ' Reading ChecklistQuestao loads the question, and TipoQuestao.Value throws if the
            ' question has no type.
            Select Case CType(ChecklistQuestao.TipoQuestao.Value, eChecklistTipoQuestao)
                Case eChecklistTipoQuestao.Data
                    If RespostaData.HasValue Then
                        ' Drops the time part so only the calendar date is kept.
                        RespostaData = RespostaData.Value.Date
                    End If
                Case eChecklistTipoQuestao.Texto, eChecklistTipoQuestao.TextoLongo
                    If Not String.IsNullOrEmpty(RespostaTexto) Then
                        Dim tamanho As Integer = RespostaTexto.Length
                        ' Returns without touching Conforme or RegraNaoConforme.
                        If tamanho > ChecklistQuestao.LimiteChars Then
                            Return False
                        End If
                    End If
                Case eChecklistTipoQuestao.Numero
                    If RespostaNumero.HasValue Then
                        ' Rounds to CasasDecimais, or to 0 when it is Nothing, using Math.Round's
                        ' default to-even rule; for example, 2.5 with 0 decimals becomes 2 and 3.5
                        ' becomes 4.
                        RespostaNumero = Math.Round(RespostaNumero.Value, If(ChecklistQuestao.CasasDecimais, 0))
                        ' Loads every range configured for the question; the first one in the
                        ' returned order that matches wins.
                        Dim ListaValorIntervalo = BOChecklistValorIntervalo.CarregaArray(New FiltroChecklistValorIntervalo With
                        {
                            .CodChecklistQuestao = CodChecklistQuestao
                        }, 0, Nothing)
                        ' A range matches when the answer satisfies every bound that is set: above
                        ' MaiorAberto, at least MaiorFechado, below MenorAberto, at most
                        ' MenorFechado. With MaiorFechado 10 and MenorAberto 20, the value 10
                        ' matches and 20 does not; a range with no bounds matches any value.
                        Dim ValorIntervalo = ListaValorIntervalo.ToList.FirstOrDefault(Function(x)
                                                                                           If x.MaiorAberto IsNot Nothing Then
                                                                                               If x.MaiorAberto >= RespostaNumero Then Return False
                                                                                           End If
                                                                                           If x.MaiorFechado IsNot Nothing Then
                                                                                               If x.MaiorFechado > RespostaNumero Then Return False
                                                                                           End If
                                                                                           If x.MenorAberto IsNot Nothing Then
                                                                                               If x.MenorAberto <= RespostaNumero Then Return False
                                                                                           End If
                                                                                           If x.MenorFechado IsNot Nothing Then
                                                                                               If x.MenorFechado < RespostaNumero Then Return False
                                                                                           End If
                                                                                           Return True
                                                                                       End Function)
                        If ValorIntervalo IsNot Nothing Then
                            Conforme = ValorIntervalo.Conforme
                            ' A nullable comparison with Nothing is not True, so only a False
                            ' range enters; a conforming result leaves any earlier
                            ' RegraNaoConforme in place.
                            If Conforme <> True Then
                                RegraNaoConforme = ValorIntervalo.Intervalo
                                Orientacao = ValorIntervalo.Orientacao
                            End If
                        Else
                            ' No matching range makes the answer non-conforming with a fixed rule
                            ' text, but the method still returns True.
                            Conforme = False
                            RegraNaoConforme = "Valor fora dos intervalos cadastrados"
                            Orientacao = String.Empty
                        End If
                    End If
                Case eChecklistTipoQuestao.SelecaoSimples
                    If Not String.IsNullOrWhiteSpace(RespostaTexto) Then
                        ' Looks up the configured option for this question and the answered text.
                        Dim ValorSelecionado = BOChecklistValorLista.CarregaArray(New FiltroChecklistValorLista With
                        {
                            .CodChecklistQuestao = CodChecklistQuestao,
                            .Valor = RespostaTexto
                        }, 0, Nothing)
                        ' The first option returned decides the result; no option means the answer
                        ' is rejected with False.
                        If ValorSelecionado.Count > 0 Then
                            Conforme = ValorSelecionado(0).Conforme
                            If Conforme <> True Then
                                RegraNaoConforme = ValorSelecionado(0).Valor
                                Orientacao = ValorSelecionado(0).Orientacao
                            End If


                        Else
                            Return False
                        End If
                    End If
                Case eChecklistTipoQuestao.SelecaoMultipla

                    If Not String.IsNullOrWhiteSpace(RespostaTexto) Then


                        ' Each semicolon-separated value must be a configured option. After one
                        ' option sets Conforme to False, later options are still looked up, so
                        ' unknown values are still rejected, but they no longer change Conforme or
                        ' the rule. For example, "A;B" with A conforming and B not ends with
                        ' Conforme False and rule "B".
                        Conforme = Nothing
                        For Each value In RespostaTexto.Split(";"c)
                            Dim ValorSelecionado = BOChecklistValorLista.CarregaArray(New FiltroChecklistValorLista With
                            {
                                .CodChecklistQuestao = CodChecklistQuestao,
                                .Valor = value
                            }, 0, Nothing)
                            If ValorSelecionado.Count > 0 Then
                                ' With Conforme Nothing this comparison is Nothing, so the next
                                ' option overwrites it.
                                If Conforme = False Then
                                    Continue For
                                End If
                                Conforme = ValorSelecionado(0).Conforme
                                If Conforme <> True Then
                                    RegraNaoConforme = ValorSelecionado(0).Valor
                                    Orientacao = ValorSelecionado(0).Orientacao
                                End If


                            Else
                                Return False
                            End If
                        Next

                    End If
                ' Media answers are not checked, and the method falls through to True.
                Case eChecklistTipoQuestao.Midia
            End Select

            Return True
        End Function


        Public Function CarregaUltimaResposta(tipoObjeto As eChecklistTipoObjeto, codChecklistQuestao As Integer, codEquipe As Integer?, codVeiculo As Integer?, Optional Trans As Object = Nothing) As Boolean
            ' Only the code that matches the object type is required; other types pass through
            ' without a check.
            Select Case tipoObjeto
                Case eChecklistTipoObjeto.Equipe
                    If Not codEquipe.HasValue Then Throw New ApplicationException("Equipe não especificada na busca pela resposta atual da questão.")

                Case eChecklistTipoObjeto.Veiculo
                    If Not codVeiculo.HasValue Then Throw New ApplicationException("Veículo não especificado na busca pela resposta atual da questão.")

            End Select
            ' The data layer fills this instance and its Boolean result is returned unchanged.
            Return DBChecklistResposta.CarregaUltimaResposta(Me, tipoObjeto, codChecklistQuestao, codEquipe, codVeiculo, Trans)
        End Function

    End Class
End Namespace
