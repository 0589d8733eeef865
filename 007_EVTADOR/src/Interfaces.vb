''' <summary>
''' Declares small contracts that the rest of the program implements for places, bulletins, app call
''' data, GPS addresses, interruption, outsourced calls and event notification. Every member is
''' abstract except those of CacheInfoDados, which is a plain data holder.
''' </summary>
Public Interface BOBaseLocal
    Function ToString() As String
End Interface

''' <summary>
''' A Structure, so each assignment or argument pass copies both fields; a change on the copy is not
''' seen by the original.
''' </summary>
Public Structure CacheInfoDados
    Public nMaxTS As Nullable(Of Integer)
    Public nConta As Integer
End Structure

Public Interface IBoletimControlador
    Sub SalvaAlteracoesBoletim(ByVal trans As Object)
End Interface

Public Interface IDadosAppAcionamento
    Property Latitude As Nullable(Of Double)
    Property Longitude As Nullable(Of Double)

    Function PossuiCoordenadas() As Boolean
    Function MudouEndereco(ByVal logradouro As String, ByVal numeral As String, ByVal complemento As String, ByVal bairro As String, ByVal cidade As String) As Boolean
End Interface

Public Interface IInfoGPS
    Property Endereco As String
    Property Numeral As String
    ReadOnly Property Bairro As BOBairro

    Sub SetInfoGPS(ByVal info As BOInfoGPS)
    Sub Salva(Optional ByVal Trans As Object = Nothing)
End Interface

Public Interface IInterromper
    ReadOnly Property Parar As Boolean
End Interface

Public Interface IOperacoesTerceirizadas
    Function CriaChamadoTerceirizada(ByVal CodUsuario As Integer, ByVal CodTerceirizada As Integer, ByVal CodChamado As Integer, ByVal CodDecisao As Integer, ByVal Transacao As Object) As BOTerceirizadaRespostaCriaChamado
End Interface

Public Interface ISolicitanteEventos
    Sub Notifica(ByVal fde As BOEvento.FabricaDeEventos)
End Interface
