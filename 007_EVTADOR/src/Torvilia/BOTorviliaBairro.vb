' Business object for one record that ties a Bairro value to a CodBairro, flagged as synonym or
' not, with loading and persistence delegated to DBTorviliaBairro. Salva and Remove add a rule on
' top of plain storage: saving a record with Sinonimo False demotes the other non-synonym records
' of the same Bairro, and removing a record promotes a remaining one if no non-synonym record is
' left. Both run their nested reads and saves on one transaction. They commit or roll back only
' when they opened it themselves.
Imports TeldeRex

Namespace Torvilia

    Public Class BOTorviliaBairro

        ''' <summary>
        ''' Fields are nullable so Nothing means not set. Salva rejects Nothing in CodBairro, Bairro
        ''' and Sinonimo, and Remove requires CodTorviliaBairro.
        ''' </summary>
        Protected Friend _CodTorviliaBairro As Integer?
        Protected Friend _CodBairro As Integer?
        Protected Friend _Bairro As Integer?
        Protected Friend _Sinonimo As Boolean?

#Region " Propriedades "

        Public Property Bairro As Integer?
            Get
                Return _Bairro
            End Get
            Set(value As Integer?)
                _Bairro = value
            End Set
        End Property

        Public Property CodTorviliaBairro As Integer?
            Get
                Return _CodTorviliaBairro
            End Get
            Set(ByVal vnewval As Integer?)
                _CodTorviliaBairro = vnewval
            End Set
        End Property

        Public Property CodBairro As Integer?
            Get
                Return _CodBairro
            End Get
            Set(ByVal vnewval As Integer?)
                _CodBairro = vnewval
            End Set
        End Property

        Public Property Sinonimo As Boolean?
            Get
                Return _Sinonimo
            End Get
            Set(ByVal vnewval As Boolean?)
                _Sinonimo = vnewval
            End Set
        End Property

#End Region

#Region " Métodos Privados e de Uso Geral "

        ' Zera os atributos do objeto
        Protected Sub ZeraObjeto()
            _CodTorviliaBairro = Nothing
            _CodBairro = Nothing
            _Bairro = Nothing
            _Sinonimo = Nothing
        End Sub

#End Region

#Region " Acesso aos Dados "

        ' Carrega o objeto com o registro da chave primária
        Public Function Carrega(ByVal CodTorviliaBairro As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
            ' Passes Me so DBTorviliaBairro fills these fields; the Boolean result comes straight
            ' from that call.
            Return DBTorviliaBairro.Carrega(Me, CodTorviliaBairro, Trans)
        End Function

        ' Carrega o objeto com o registro da chave alternada
        Public Function CarregaAK1(ByVal CodBairro As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
            Return DBTorviliaBairro.CarregaAK1(Me, CodBairro, Trans)
        End Function

        ' Carrega uma coleção de acordo com o filtro
        Public Shared Function CarregaArray(ByVal Filtro As FiltroTorviliaBairro, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTorviliaBairro()
            Return DBTorviliaBairro.CarregaArray(Filtro, nMaxReg, Trans)
        End Function

        ' Salva o objeto no banco de dados
        Public Sub Salva(Optional ByVal Trans As Object = Nothing)
            ' Validation runs before any transaction is opened, so a missing field throws without
            ' touching the database.
            If _CodBairro Is Nothing Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaBairrosColCod_Bairro")))
            End If

            If _Bairro Is Nothing Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaBairrosColBairro")))
            End If

            If _Sinonimo Is Nothing Then
                Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmTorviliaBairrosColSinonimo")))
            End If

            ' bTransExterna is True when the caller passed a transaction. Only a transaction opened
            ' here is committed or rolled back here.
            Dim bTransExterna As Boolean = (Trans IsNot Nothing)

            Try
                ' Caso não tenha sido passada uma transação aberta, abre uma transação 
                If Trans Is Nothing Then
                    Trans = DBControl.CriaTransacao(eDatabases.Producao)
                End If

                ' Sinonimo was checked for Nothing above, so this test is always True or False
                ' here.
                If Not Sinonimo Then
                    Dim DadosTorviliaBairro As BOTorviliaBairro()

                    ' The read runs on Trans so it sees changes already made inside the same
                    ' transaction.
                    DadosTorviliaBairro = CarregaArray(New FiltroTorviliaBairro With {.Bairro = Bairro, .Sinonimo = False}, Trans:=Trans)

                    For Each dados In DadosTorviliaBairro

                        ' A new record (CodTorviliaBairro Nothing) demotes every match. An
                        ' existing one skips itself. Example: saving C as non-synonym with A and B
                        ' already non-synonym for Bairro 5 turns A and B into synonyms.
                        If CodTorviliaBairro Is Nothing OrElse CodTorviliaBairro <> dados.CodTorviliaBairro Then
                            dados.Sinonimo = True
                            ' The nested Salva gets Trans, so it does not commit on its own. Its
                            ' Sinonimo is now True, so it skips this demotion block and does not
                            ' recurse further.
                            dados.Salva(Trans)
                        End If

                    Next
                End If

                DBTorviliaBairro.Salva(Me, Trans)

                If Not bTransExterna Then
                    DBControl.FinalizaTransacao(Trans, True)
                End If
            Catch ex As Exception
                If Not bTransExterna Then
                    DBControl.FinalizaTransacao(Trans, False)
                End If
                ' Rethrows the original exception after the rollback, so callers still see the
                ' failure.
                Throw
            End Try
        End Sub

        Public Sub Remove(Optional ByVal Trans As Object = Nothing)
            If _CodTorviliaBairro Is Nothing Then
                Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabTORVILIA_BAIRROSingular")))
            End If

            ' Same ownership rule as in Salva: only a transaction opened here is finished here.
            Dim bTransExterna As Boolean = (Trans IsNot Nothing)

            Try
                ' Caso não tenha sido passada uma transação aberta, abre uma transação 
                If Trans Is Nothing Then
                    Trans = DBControl.CriaTransacao(eDatabases.Producao)
                End If

                Dim DadosTorviliaBairro As BOTorviliaBairro()

                ' Deleting first keeps this record out of the reload below.
                DBTorviliaBairro.Remove(Me, Trans)

                DadosTorviliaBairro = CarregaArray(New FiltroTorviliaBairro With {.Bairro = Bairro}, Trans:=Trans)

                If DadosTorviliaBairro.Count > 0 Then
                    ' Records with Sinonimo Nothing count as synonyms here. Example: A
                    ' (non-synonym) is removed and B and C remain as synonyms, so B, the first
                    ' returned, becomes non-synonym.
                    If Not DadosTorviliaBairro.Where(Function(x) Not x.Sinonimo.GetValueOrDefault(False)).Any Then
                        DadosTorviliaBairro(0).Sinonimo = False
                        ' Saving B with Sinonimo False runs its demotion search, which finds no
                        ' other non-synonym record for that Bairro.
                        DadosTorviliaBairro(0).Salva(Trans)
                    End If
                End If

                If Not bTransExterna Then
                    DBControl.FinalizaTransacao(Trans, True)
                End If
            Catch ex As Exception
                If Not bTransExterna Then
                    DBControl.FinalizaTransacao(Trans, False)
                End If
                Throw
            End Try
        End Sub

#End Region

    End Class

End Namespace
