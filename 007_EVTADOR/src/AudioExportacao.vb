''' <summary>
''' Writes an access-log entry whenever a user exports an audio or video file. The three-argument
''' overloads first work out which database holds the given chamado, then pass it to the
''' four-argument overloads. Those call BOAcesso.RegistraAcesso with the current time, this
''' machine's name, a message containing the file name and the matching export operation.
''' </summary>
Public Class AudioExportacao
    Public Shared Sub RegistraExportacaoAudio(ByVal CodUsuario As Int32, ByVal FileName As String, ByVal CodChamado As Int32?)
        Dim BaseDeChamado As eDatabases? = Nothing
        If CodChamado.HasValue Then
            ' When the chamado is found in neither database this stays Nothing, and the entry is
            ' still written without a database.
            BaseDeChamado = ProcuraBancoChamado(CodChamado)
        End If
        RegistraExportacaoAudio(CodUsuario, FileName, CodChamado, BaseDeChamado)
    End Sub

    Public Shared Sub RegistraExportacaoAudio(ByVal CodUsuario As Int32, ByVal FileName As String, ByVal CodChamado As Int32?, ByVal DatabaseDoChamado As eDatabases?)
        ' A null, empty or whitespace-only file name writes no entry at all.
        If Not String.IsNullOrWhiteSpace(FileName) Then
            BOAcesso.RegistraAcesso(CodUsuario, BOMisc.DataHoraAtual(Nothing, Nothing), My.Computer.Name, $"Foi exportado o arquivo de áudio {FileName}", eOperacaoAcesso.SalvarAudio, CodChamado, DatabaseDoChamado, Nothing)
        End If
    End Sub

    Public Shared Sub RegistraExportacaoVideo(ByVal CodUsuario As Int32, ByVal FileName As String, ByVal CodChamado As Int32?)
        Dim BaseDeChamado As eDatabases? = Nothing
        If CodChamado.HasValue Then
            BaseDeChamado = ProcuraBancoChamado(CodChamado)
        End If
        RegistraExportacaoVideo(CodUsuario, FileName, CodChamado, BaseDeChamado)
    End Sub

    Public Shared Sub RegistraExportacaoVideo(ByVal CodUsuario As Int32, ByVal FileName As String, ByVal CodChamado As Int32?, ByVal DatabaseDoChamado As eDatabases?)
        If Not String.IsNullOrWhiteSpace(FileName) Then
            BOAcesso.RegistraAcesso(CodUsuario, BOMisc.DataHoraAtual(Nothing, Nothing), My.Computer.Name, $"Foi exportado o arquivo de vídeo {FileName}", eOperacaoAcesso.SalvarVideo, CodChamado, DatabaseDoChamado, Nothing)
        End If
    End Sub

    Private Shared Function ProcuraBancoChamado(CodChamado As Integer) As eDatabases?
        Try
            Dim BOAux As New BOChamado
            ' Production is checked first, so a chamado that loads from both databases resolves to
            ' Producao.
            If BOAux.Carrega(CodChamado, Nothing, eDatabases.Producao) Then
                Return eDatabases.Producao
            ElseIf BOAux.Carrega(CodChamado, Nothing, eDatabases.DataWarehouse) Then
                Return eDatabases.DataWarehouse
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
