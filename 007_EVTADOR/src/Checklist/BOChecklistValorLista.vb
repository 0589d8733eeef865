' Holds one allowed answer value for a single- or multiple-selection checklist question, with a
' Conforme flag and guidance text. The Valor setter limits it to 70 characters with no semicolons.
' Salva requires the question code, a non-blank value and Conforme, and it accepts only parent
' questions of the two selection types. Remove deletes the row and then reloads the parent
' question, deactivating it when it has no values left. ChecklistQuestao caches the parent
' question the same way as in BOChecklistValorIntervalo.
Option Explicit On

Namespace Checklist
    Public Class BOChecklistValorLista
        Protected Friend _Conforme As System.Nullable(Of Boolean)
        Protected Friend _CodChecklistQuestao As System.Nullable(Of Int32)
        Protected Friend _CodChecklistValorLista As System.Nullable(Of Int32)
        ''' <summary>
        ''' Cache behind ChecklistQuestao, reloaded whenever its code no longer matches
        ''' _CodChecklistQuestao.
        ''' </summary>
        Protected Friend _refCodChecklistQuestao As BOChecklistQuestao
        Protected Friend _Orientacao As String
        Protected Friend _Valor As String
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
        Public Property CodChecklistValorLista() As System.Nullable(Of Int32)
            Get
                Return _CodChecklistValorLista
            End Get
            Set(ByVal Value As System.Nullable(Of Int32))
                _CodChecklistValorLista = Value
            End Set
        End Property
        ''' <summary>
        ''' With no cache or a mismatched code, the same instance is reloaded, for example from
        ''' question 5 to question 7. With no code on this record, a fresh empty question is
        ''' returned.
        ''' </summary>
        Public ReadOnly Property ChecklistQuestao() As BOChecklistQuestao
            Get
                Dim bNovo As Boolean = False

                If _refCodChecklistQuestao Is Nothing Then
                    _refCodChecklistQuestao = New BOChecklistQuestao()
                    bNovo = True
                End If

                If Not bNovo And Not _CodChecklistQuestao.HasValue Then
                    bNovo = True
                End If
                If Not bNovo And Not _refCodChecklistQuestao.CodChecklistQuestao.HasValue Then
                    bNovo = True
                End If
                If Not bNovo Then
                    ' This is reached only when both codes have values, so .Value cannot throw.
                    If _refCodChecklistQuestao.CodChecklistQuestao.Value <> _CodChecklistQuestao.Value Then
                        bNovo = True
                    End If
                End If

                If bNovo Then
                    If Not (_CodChecklistQuestao.HasValue) Then
                        _refCodChecklistQuestao = New BOChecklistQuestao()
                    Else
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
                ' Nothing passes; 200 characters are accepted and 201 throw.
                If Value?.Length > 200 Then
                    Throw New ApplicationException($"Orientação só pode aceitar valores de até 200 caracteres. O valor '{Value}' não é válido.")
                End If
                _Orientacao = Value
            End Set
        End Property
        Public Property Valor() As String
            Get
                Return _Valor
            End Get
            Set(ByVal Value As String)
                ' Nothing passes both tests, because the ?. results are Nothing and an If treats
                ' them as not True; 70 characters are accepted and 71 throw.
                If Value?.Length > 70 Then
                    Throw New ApplicationException($"Valor só pode aceitar valores de até 70 caracteres. O valor '{Value}' não é válido.")
                End If
                ' This runs after the length check, so an over-long value that also contains a
                ' semicolon reports the length error.
                If Value?.Contains(";") Then
                    Throw New ApplicationException($"Valor não pode conter o caracter ';' (ponto e vírgula). O valor '{Value}' não é válido.")
                End If
                _Valor = Value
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

        Protected Sub ZeraObjeto()
            _Conforme = Nothing
            _CodChecklistQuestao = Nothing
            _CodChecklistValorLista = Nothing
            _refCodChecklistQuestao = Nothing
            ' Orientacao and Valor are reset to empty strings, and an empty Valor fails the
            ' required check in Salva.
            _Orientacao = String.Empty
            _Valor = String.Empty
            _Tstamp = Nothing
        End Sub
        Public Function Carrega(CodChecklistValorLista As System.Int32, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBChecklistValorLista.Carrega(Me, CodChecklistValorLista, Trans)
        End Function
        ''' <summary>
        ''' The alternate key is the question code plus the value text.
        ''' </summary>
        Public Function CarregaAK1(CodChecklistQuestao As System.Int32, FiltroValor As System.String, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBChecklistValorLista.CarregaAK1(Me, CodChecklistQuestao, FiltroValor, Trans)
        End Function

        ''' <summary>
        ''' The plain list load delegates to the exception variant with Nothing as the exception
        ''' list.
        ''' </summary>
        Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistValorLista, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
            DBChecklistValorLista.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
        End Sub
        Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistValorLista, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
            DBChecklistValorLista.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
        End Sub
        Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistValorLista, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistValorLista()
            Return DBChecklistValorLista.CarregaArray(Filtro, nMaxReg, Trans)
        End Function
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)

            If Not _CodChecklistQuestao.HasValue Then
                Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistValoresListasColCodChecklistQuestao")}: Campo obrigatório não preenchido.")
            End If
            ' A value made only of whitespace counts as missing.
            If String.IsNullOrWhiteSpace(_Valor) Then
                Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistValoresListasColValor")}: Campo obrigatório não preenchido.")
            End If
            If Not _Conforme.HasValue Then
                Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistValoresListasColConforme")}: Campo obrigatório não preenchido.")
            End If


            Dim oChecklistQuestao As New BOChecklistQuestao
            ' OrElse skips the type test when the parent fails to load. The parent must be either
            ' SelecaoSimples or SelecaoMultipla, and a question with no type is compared using the
            ' enum's default value.
            If Not oChecklistQuestao.Carrega(_CodChecklistQuestao, Trans) OrElse (oChecklistQuestao.TipoQuestao.GetValueOrDefault <> Checklist.eChecklistTipoQuestao.SelecaoSimples AndAlso oChecklistQuestao.TipoQuestao.GetValueOrDefault <> Checklist.eChecklistTipoQuestao.SelecaoMultipla) Then
                Throw New ApplicationException($"{TeldeRex.ML.Valor("frmChecklistValoresListasColCodChecklistQuestao")}: Associação inválida.")
            End If

            DBChecklistValorLista.Salva(Me, Trans)
        End Sub
        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            ' Both the code and the timestamp must be present; if either is missing the same
            ' message is shown.
            If Not _CodChecklistValorLista.HasValue Then
                Throw New ApplicationException($"Este {TeldeRex.ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
            End If
            If Not _Tstamp.HasValue Then
                Throw New ApplicationException($"Este {TeldeRex.ML.Valor("TabCHECKLIST_VALORES_LISTASSingular")} ainda não foi salvo no banco de dados para poder ser removido.")
            End If

            ' The delete runs first so that SemValores, checked below, no longer counts the value
            ' just removed.
            DBChecklistValorLista.Remove(Me, Trans)

            'o resto a partir daqu ni é por causa de um trigger:

            Dim oChecklistQuestao As New BOChecklistQuestao
            With oChecklistQuestao
                ' The parent is loaded into a separate instance, using the same transaction
                ' argument as the delete.
                .Carrega(Me.CodChecklistQuestao, Trans)
                ' A question whose Ativo is unset is treated as active; a question that is already
                ' inactive is left alone and not saved again.
                If Not .Ativo.HasValue OrElse .Ativo.GetValueOrDefault Then
                    If .SemValores(Trans) Then
                        'imagine uma questao tipo Seleção Múltipla ou tipo Seleção Simples que ficou sem valores (porque uma ação de usuário removerá o último valor da tbchcken_valeore_lista associada. essa questão ficará inativa, pois não pode operação com uma questão SM ou SS se não existirem valores que elas podem assumir!
                        .Ativo = False
                        ' The deactivation is saved with the same Trans that was passed to the
                        ' delete.
                        .Salva(Trans)
                    End If
                End If
            End With


        End Sub
    End Class
End Namespace
