' Represents one checklist term: a name, title, text, acceptance wording and a validity window
' from Inicio to Fim. It persists itself through DBChecklistTermo. Setters cap string lengths,
' Salva enforces the required fields before delegating, and Remove demands an object with both a
' key and a Tstamp. Two shared methods carry the validity rules. CarregaTermoVigente finds the
' open term, and IniciaVigencia, inside one CHK transaction, closes that term and opens another at
' the same instant. A term that has ever started is refused and cannot be started again.
Imports TeldeRex

Namespace Checklist
    Public Class BOChecklistTermo

#Region "Variáveis Internas"

        ''' <summary>
        ''' Fields are Protected Friend, so code in the same assembly can set them directly, which
        ''' skips the length checks the setters apply.
        ''' </summary>
        Protected Friend _Aceite As String
        Protected Friend _CodChecklistTermo As Nullable(Of Int32)
        Protected Friend _Fim As Nullable(Of DateTime)
        Protected Friend _Inicio As Nullable(Of DateTime)
        Protected Friend _Nome As String
        Protected Friend _Texto As String
        Protected Friend _Titulo As String
        ''' <summary>
        ''' Remove refuses to run while this or the key is empty.
        ''' </summary>
        Protected Friend _Tstamp As Nullable(Of Int32)

#End Region
#Region "Propriedades"

        Public Property Aceite() As String
            Get
                Return _Aceite
            End Get
            Set(ByVal Value As String)
                ' Nothing is accepted as is, and anything longer than 100 characters throws. For
                ' example, a 101-character string is rejected with the value quoted in the
                ' message.
                If Value IsNot Nothing Then
                    If Value.Length > 100 Then
                        Throw New ApplicationException(String.Format("Aceite só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", Value))
                    End If
                End If
                _Aceite = Value
            End Set
        End Property

        Public Property CodChecklistTermo() As Nullable(Of Int32)
            Get
                Return _CodChecklistTermo
            End Get
            Set(ByVal Value As Nullable(Of Int32))
                _CodChecklistTermo = Value
            End Set
        End Property

        Public Property Fim() As Nullable(Of DateTime)
            Get
                Return _Fim
            End Get
            Set(ByVal Value As Nullable(Of DateTime))
                _Fim = Value
            End Set
        End Property

        Public Property Inicio() As Nullable(Of DateTime)
            Get
                Return _Inicio
            End Get
            Set(ByVal Value As Nullable(Of DateTime))
                _Inicio = Value
            End Set
        End Property

        Public Property Nome() As String
            Get
                Return _Nome
            End Get
            Set(ByVal Value As String)
                If Value IsNot Nothing Then
                    ' This setter caps Nome at 20 characters. Empty or whitespace-only strings
                    ' pass here and are rejected later by Salva.
                    If Value.Length > 20 Then
                        Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 20 caracteres. O valor '{0}' não é válido.", Value))
                    End If
                End If
                _Nome = Value
            End Set
        End Property

        Public Property Texto() As String
            Get
                Return _Texto
            End Get
            Set(ByVal Value As String)
                If Value IsNot Nothing Then
                    ' The cap here is 4000 characters, and Texto is also required by Salva.
                    If Value.Length > 4000 Then
                        Throw New ApplicationException(String.Format("Texto só pode aceitar valores de até 4000 caracteres. O valor '{0}' não é válido.", Value))
                    End If
                End If
                _Texto = Value
            End Set
        End Property

        Public Property Titulo() As String
            Get
                Return _Titulo
            End Get
            Set(ByVal Value As String)
                If Value IsNot Nothing Then
                    If Value.Length > 100 Then
                        Throw New ApplicationException(String.Format("Título só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", Value))
                    End If
                End If
                _Titulo = Value
            End Set
        End Property

        Public Property Tstamp() As Nullable(Of Int32)
            Get
                Return _Tstamp
            End Get
            Set(ByVal Value As Nullable(Of Int32))
                _Tstamp = Value
            End Set
        End Property

#End Region
#Region "Rotinas Internas"

        ''' <summary>
        ''' Resets strings to String.Empty rather than Nothing, so a reset object fails Salva at the
        ''' Nome check. It also clears the key and Tstamp, so Remove rejects it.
        ''' </summary>
        Protected Sub ZeraObjeto()
            _Aceite = String.Empty
            _CodChecklistTermo = Nothing
            _Fim = Nothing
            _Inicio = Nothing
            _Nome = String.Empty
            _Texto = String.Empty
            _Titulo = String.Empty
            _Tstamp = Nothing
        End Sub

#End Region
#Region "Carrega"

        ''' <summary>
        ''' Fills this instance from the row with the given key and returns the found flag from
        ''' DBChecklistTermo. IniciaVigencia uses that flag to reject unknown codes.
        ''' </summary>
        Public Function Carrega(CodChecklistTermo As Int32, Optional Trans As Object = Nothing) As Boolean
            Return DBChecklistTermo.Carrega(Me, CodChecklistTermo, Trans)
        End Function

        ''' <summary>
        ''' Loads this instance by name rather than by key and returns the data layer's found flag.
        ''' </summary>
        Public Function CarregaAK1(FiltroNome As String, Optional Trans As Object = Nothing) As Boolean
            Return DBChecklistTermo.CarregaAK1(Me, FiltroNome, Trans)
        End Function

#End Region
#Region "CarregaLista"

        Public Shared Sub CarregaListaAK1(oList As Object, Filtro As FiltroChecklistTermo, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing)
            ' Behaves like CarregaListaAK1Excecao with Nothing as the exception list.
            DBChecklistTermo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
        End Sub

        Public Shared Sub CarregaListaAK1Excecao(oList As Object, Filtro As FiltroChecklistTermo, oExceptionList As Object, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing)
            DBChecklistTermo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
        End Sub

        Public Shared Function CarregaArray(Filtro As FiltroChecklistTermo, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing) As BOChecklistTermo()
            Return DBChecklistTermo.CarregaArray(Filtro, nMaxReg, Trans)
        End Function


#End Region
#Region "Salva"

        Public Sub Salva(Optional Trans As Object = Nothing)
            ' Checks run in the order Nome, Titulo, Texto, Aceite and stop at the first blank one;
            ' whitespace-only counts as blank. Inicio and Fim are not checked. Each message is
            ' prefixed with the text returned for that field's column key.
            If String.IsNullOrWhiteSpace(_Nome) Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistTermosColNome")))
            End If
            If String.IsNullOrWhiteSpace(_Titulo) Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistTermosColTitulo")))
            End If
            If String.IsNullOrWhiteSpace(_Texto) Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistTermosColTexto")))
            End If
            If String.IsNullOrWhiteSpace(_Aceite) Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistTermosColAceite")))
            End If
            DBChecklistTermo.Salva(Me, Trans)
        End Sub

#End Region
#Region "Remove Me"

        Public Sub Remove(Optional Trans As Object = Nothing)
            ' The key and Tstamp must both be present; either one missing raises the same
            ' not-saved message.
            If Not _CodChecklistTermo.HasValue Then
                Dim Msg As String = "Este termo ainda não foi salvo no banco de dados para poder ser removido."
                Throw New ApplicationException(Msg)
            End If
            If Not _Tstamp.HasValue Then
                Dim Msg As String = "Este termo ainda não foi salvo no banco de dados para poder ser removido."
                Throw New ApplicationException(Msg)
            End If
            DBChecklistTermo.Remove(Me, Trans)
        End Sub

#End Region
#Region "Métodos Próprios"

        Public Shared Function CarregaTermoVigente(Optional ByVal trans As Object = Nothing) As BOChecklistTermo
            Try
                ' Asks for terms with Inicio set and Fim empty, with 0 as the row limit. The
                ' ordering below reads Inicio.Value, so it depends on the filter having excluded
                ' rows with no Inicio.
                Dim oTermos As BOChecklistTermo() = BOChecklistTermo.CarregaArray(New FiltroChecklistTermo With {.InicioNull = False, .FimNull = True}, 0, trans)
                ' When several terms are open, the one started most recently wins: open terms
                ' started at 08:00 and 09:00 give the 09:00 one. An empty result returns Nothing.
                Dim oTermosDesc = oTermos.OrderByDescending(Function(x) x.Inicio.Value).ToArray
                If oTermosDesc.Count > 0 Then
                    Return oTermosDesc(0)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                ' Rethrows unchanged, keeping the original stack.
                Throw
            End Try
        End Function

        Public Shared Sub IniciaVigencia(ByVal codChecklistTermo As Int32?)
            Dim trans As Object = Nothing
            Try
                ' Every read and write below shares this transaction, so closing the old term and
                ' starting the new one commit or roll back together.
                trans = DBControl.CriaTransacao(eDatabases.CHK)
                ' The current term is read before the new term's Inicio is set, so the new term
                ' cannot be picked up as the term to close.
                Dim oTermoVigente As BOChecklistTermo = CarregaTermoVigente(trans)
                ' One timestamp serves as both the old term's Fim and the new term's Inicio,
                ' leaving no gap or overlap between them.
                Dim novaVigencia As Date = BOMisc.DataHoraAtual()
                Dim oTermo As New BOChecklistTermo()
                ' codChecklistTermo.Value throws if the argument is Nothing. Like the checks
                ' below, that exception lands in the Catch, which rolls back and wraps it.
                If Not oTermo.Carrega(codChecklistTermo.Value, trans) Then
                    Throw New ApplicationException("Termo informado inexistente.")
                End If
                ' A term with any Inicio, open or closed, is refused, so each term gets at most
                ' one validity period. This also blocks a call for the term that is already
                ' current.
                If oTermo.Inicio IsNot Nothing Then
                    Throw New ApplicationException("Termo informado já esteve vigente. Um termo não pode ter mais de um período de vigência.")
                End If
                If oTermoVigente IsNot Nothing Then
                    oTermoVigente.Fim = novaVigencia
                    ' Salva reruns the required-field checks on the old term; if they fail, the
                    ' whole operation rolls back.
                    oTermoVigente.Salva(trans)
                End If
                oTermo.Inicio = novaVigencia
                oTermo.Salva(trans)
                DBControl.FinalizaTransacao(trans, True)
            Catch ex As Exception
                ' Any failure rolls back and is rethrown wrapped in a generic message, with the
                ' cause as InnerException.
                DBControl.FinalizaTransacao(trans, False)
                Throw New ApplicationException("Não foi possível iniciar a vigência do termo.", ex)
            End Try
        End Sub

#End Region
#Region "Métodos Próprios Fim"

#End Region

    End Class


End Namespace
