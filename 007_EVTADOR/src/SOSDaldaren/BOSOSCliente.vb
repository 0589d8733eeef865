' Decides whether a chamado's patient must receive a consent term and suggests a client type for
' private patients. NecessitaTermo returns True only when all of the following hold: the SOS
' module is installed, the consent parameter is on, the client-type parameter loads with non-empty
' text, and the chamado's first patient has a client type that EhClienteParticular accepts. Every
' other path ends in False.
Namespace SOSDaldaren
    Public Class BOSOSCliente

        Public Shared Function NecessitaTermo(CodChamado As Integer, Optional database As eDatabases = eDatabases.Producao) As Boolean

            If BOSOSDaldaren.ModuloSOSInstalado Then

                Dim solicitaPaciente As Boolean = BOParametro.CacheValorBit(eParametros.SOS_Paciente_Particular_requisitar_ok_para_utilizacao_dos_dados_pelo_sos, Nothing).GetValueOrDefault(False)
                If Not solicitaPaciente Then Return False

                Dim param As New BOParametro
                If (param.CarregaAK1(eParametros.SOS_Paciente_Particular_tipo_cliente_que_abre_contract, Nothing, Nothing) AndAlso param.ValorText.Length > 0) Then

                    ' A cap of 1 means only the first patient returned for the chamado is
                    ' examined.
                    Dim pacs As BOPaciente() = BOPaciente.CarregaArray(New FiltroPaciente() With {.CodChamado = CodChamado}, 1, Nothing, database)

                    If pacs.Count > 0 Then
                        If (pacs(0).TipoCliente.HasValue AndAlso EhClienteParticular(pacs(0).TipoCliente.Value)) Then Return True
                    End If

                End If

            End If

            Return False

        End Function

        Public Shared Function EhClienteParticular(TipoCliente As Integer) As Boolean
            Dim tipoClienteBO As New BOTipoCliente
            ' An unknown client-type code returns False, and a client type whose EnviarTermo is
            ' Nothing also counts as False.
            If Not tipoClienteBO.Carrega(TipoCliente, Nothing) Then Return False
            Return CType(tipoClienteBO.EnviarTermo, Nullable(Of Boolean)).GetValueOrDefault()
        End Function

        Public Shared Function SugereTipoClienteParticular(CodSolicitante As Integer?) As Integer?
            If CodSolicitante.HasValue Then
                Dim tiposClientes As BOTipoCliente() = BOTipoCliente.CarregaArray(New FiltroTipoCliente() With {.Ativo = True, .HabilitaAbaFaturamento = True, .CodSolicitante = CodSolicitante}, 0, Nothing, eDatabases.Producao)
                ' A type is suggested only when exactly one active, billing-enabled type matches
                ' the requester. Zero matches, several matches, or no requester all give Nothing.
                If tiposClientes.Count = 1 Then Return tiposClientes(0).CodTipoCl
            End If
            Return Nothing
        End Function

    End Class
End Namespace
