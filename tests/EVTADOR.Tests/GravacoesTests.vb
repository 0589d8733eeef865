Imports System.IO

''' <summary>
''' Call recordings: found by the call's time and phone in the recorder's dated folders,
''' post-processed (small, silent, encrypted) and their export audited. The recorder's share is a
''' temporary folder.
''' </summary>
Public Class GravacoesTests

    ''' <summary>
    ''' A unique temporary folder with year, month and day subfolders matching the day used in the
    ''' recordings' names.
    ''' </summary>
    Private Shared Function Pasta() As String
        Dim sPasta As String = Path.Combine(Path.GetTempPath(), "gravacoes-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sPasta, "2024", "03", "05"))
        Return sPasta
    End Function

    Private Shared Function Gravacao(sPasta As String, sOrigem As String, sInicio As String, sFim As String, sExt As String) As String
        ' The recorder's name format carries board, channel, origin, destination, and start and
        ' end. In start and end, a semicolon separates date from time and hyphens separate the
        ' time's parts.
        Return Path.Combine(sPasta, "2024", "03", "05", $"Placa=1_Canal=5_Origem={sOrigem}_Destino=192_Inicio=2024-03-05;{sInicio}_Fim=2024-03-05;{sFim}{sExt}")
    End Function

    ''' <summary>A mono 8 kHz 8-bit WAV as the recorder writes it: silent (all zero) or with sound.</summary>
    Private Shared Sub Wav(sArquivo As String, nAmostras As Integer, bSilencio As Boolean)
        ' The array starts all zero, which is the silent case. The fixed seed makes the sound
        ' bytes the same on every run.
        Dim aDados(nAmostras - 1) As Byte
        If Not bSilencio Then Call New Random(47).NextBytes(aDados)
        Using oEscritor As New BinaryWriter(File.Create(sArquivo))
            ' RIFF chunk size is 36 plus the data length: 4 for WAVE, 24 for the fmt chunk and 8
            ' for the data chunk header.
            oEscritor.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : oEscritor.Write(36 + nAmostras) : oEscritor.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            ' The fmt chunk is 16 bytes: PCM, one channel, 8000 Hz, byte rate 8000 (8000 × 1
            ' channel × 1 byte), block align 1, 8 bits.
            oEscritor.Write(16) : oEscritor.Write(CShort(1)) : oEscritor.Write(CShort(1)) : oEscritor.Write(8000) : oEscritor.Write(8000) : oEscritor.Write(CShort(1)) : oEscritor.Write(CShort(8))
            ' The data chunk holds one byte per sample, so 4000 samples last half a second at 8000
            ' Hz.
            oEscritor.Write(Text.Encoding.ASCII.GetBytes("data")) : oEscritor.Write(nAmostras) : oEscritor.Write(aDados)
        End Using
    End Sub

    <Fact>
    Public Sub GravacoesDaLigacaoSaoAchadasPeloHorarioEPeloTelefone()
        Banco.Inicializa()
        Dim sPasta As String = Pasta()
        Try
            ' The call runs from 10:00 to 10:05 and its phone's last 8 digits are 33334747.
            Dim oLigacao As New BOLigacao With {.Classificacao = 1, .HoraInicio = New Date(2024, 3, 5, 10, 0, 0), .HoraFim = New Date(2024, 3, 5, 10, 5, 0), .Ramal = "4747", .Sentido = 1, .Telefone = "8133334747"}
            oLigacao.Salva()
            ' Trace of the seven files: the 10:01 .mp3 and the 10:06 encrypted file match. The
            ' rest are left out: the whole phone plus a digit as origin, another number, a .wav,
            ' one starting at 11:00, and a name outside the format.
            For Each sArquivo In {Gravacao(sPasta, "33334747", "10-01-00", "10-04-00", ".mp3"), Gravacao(sPasta, "81333347470", "10-02-00", "10-03-00", ".mp3"),
                                  Gravacao(sPasta, "33334747", "10-06-00", "10-07-00", ".mp3.TRUEAudio"), Gravacao(sPasta, "99998888", "10-01-00", "10-04-00", ".mp3"),
                                  Gravacao(sPasta, "33334747", "10-01-00", "10-04-00", ".wav"), Gravacao(sPasta, "33334747", "11-00-00", "11-01-00", ".mp3"),
                                  Path.Combine(sPasta, "2024", "03", "05", "outro formato.mp3")}
                ' The file content does not matter to the search.
                File.WriteAllText(sArquivo, "audio")
            Next
            ArquivoGravacao.SearchPath = sPasta

            Dim aAchadas As ArquivoGravacao() = ArquivoGravacao.PesquisarGravacoesE1(oLigacao.CodLigacao.Value)
            ' The results are sorted so the assertion can rely on their order by start time.
            Array.Sort(aAchadas)
            ' The last 8 digits of the phone as the origin, within 5 minutes of the call, .mp3 or encrypted.
            Assert.Equal({"10-01-00", "10-06-00"}, aAchadas.Select(Function(a) a.HorarioInicio.Value.ToString("HH-mm-ss")).ToArray())
            Assert.Equal("1", aAchadas(0).Placa)
            Assert.Equal("5", aAchadas(0).Canal)
            ' The 10:01 to 10:04 recording lasts 3 minutes, derived from the name.
            Assert.Equal(TimeSpan.FromMinutes(3), aAchadas(0).Duracao)
            ' Ext holds only the last extension.
            Assert.Equal(".TRUEAudio", aAchadas(1).Ext)

            ArquivoGravacao.SearchPath = Path.Combine(sPasta, "nada")
            ' A missing share throws with the localized message.
            Dim ex = Assert.Throws(Of ApplicationException)(Function() ArquivoGravacao.PesquisarGravacoesE1(oLigacao.CodLigacao.Value))
            Assert.Equal(ML.Valor("MDI.msg.010"), ex.Message)
        Finally
            ' SearchPath and PathAudio are shared, so they are reset in the Finally blocks for the
            ' tests that follow.
            ArquivoGravacao.SearchPath = String.Empty
            Directory.Delete(sPasta, True)
        End Try
    End Sub

    <Fact>
    Public Sub ProcessamentoSeparaPequenosEMudosECriptografaOsDemais()
        Banco.Inicializa()
        Dim sPasta As String = Pasta()
        Dim sPastaMp3 As String = Pasta()
        Dim sOriginal As String = AudioKhomp.PathAudio
        Try
            AudioKhomp.PathAudio = sPasta
            ' The recordings are small (500 samples), silent (4000 zeros), with sound (4000 random
            ' bytes), plus a non-WAV .mp3.
            Dim sPequeno As String = Gravacao(sPasta, "1", "09-00-00", "09-00-01", ".wav")
            Dim sMudo As String = Gravacao(sPasta, "2", "09-10-00", "09-11-00", ".wav")
            Dim sComSom As String = Gravacao(sPasta, "3", "09-20-00", "09-21-00", ".wav")
            Dim sMp3 As String = Gravacao(sPasta, "4", "09-30-00", "09-31-00", ".mp3")
            Wav(sPequeno, 500, False)
            Wav(sMudo, 4000, True)
            Wav(sComSom, 4000, False)
            File.WriteAllText(sMp3, "mp3")
            Dim aComSom As Byte() = File.ReadAllBytes(sComSom)

            ' Silence is tested, there is no MP3 conversion, and everything is encrypted with the
            ' given key.
            Dim oRetorno As AudioKhomp.RetornoProcessamento = AudioKhomp.ProcessaArquivos(New AudioKhomp.ParametrosProcessamento With {
                .DataInicio = New Date(2024, 3, 5), .TestarSilencio = True, .ConverterMP3 = False, .ChaveCriptografia = "chave gravacoes", .CriptografarTudo = True})

            Assert.Empty(oRetorno.Excecoes)
            ' The small recording moves to the DirPequeno folder under the same dated subfolders.
            Assert.True(File.Exists(Path.Combine(sPasta, AudioKhomp.DirPequeno, "2024", "03", "05", Path.GetFileName(sPequeno))))
            Assert.Equal(Path.Combine(sPasta, AudioKhomp.DirSilencio, "2024", "03", "05", Path.GetFileName(sMudo)), oRetorno.ArquivosMudos.Single())
            ' The last silent start is 09:10 and the last valid one is 09:30, the .mp3's.
            Assert.Equal(New Date(2024, 3, 5, 9, 10, 0), oRetorno.UltimoArquivoMudo.Value)
            Assert.Equal(New Date(2024, 3, 5, 9, 30, 0), oRetorno.UltimoArquivoValido.Value)
            ' The count is 0 because valid recordings follow the silent one.
            Assert.Equal(0, oRetorno.ArquivosMudosConsecutivos)
            ' The recording with sound is kept only encrypted with the key, as BOSeguranca reads it back.
            Assert.False(File.Exists(sComSom))
            ' Decrypting to the original path with the same key must reproduce the recorded bytes
            ' exactly.
            BOSeguranca.EncriptaDecriptaArquivo(sComSom & ".TRUEAudio", sComSom, "chave gravacoes", BOSeguranca.AcaoCriptografia.Decripta, False)
            Assert.Equal(aComSom, File.ReadAllBytes(sComSom))
            ' The .mp3 still exists under its own name after the pass.
            Assert.True(File.Exists(sMp3))

            ' With ConverterMP3 on, lame turns the recording into an MP3, the WAV goes and the MP3 is encrypted.
            AudioKhomp.PathAudio = sPastaMp3
            Dim sWav As String = Gravacao(sPastaMp3, "5", "09-40-00", "09-41-00", ".wav")
            Wav(sWav, 4000, False)
            AudioKhomp.LamePath = "/usr/bin/lame"
            oRetorno = AudioKhomp.ProcessaArquivos(New AudioKhomp.ParametrosProcessamento With {
                .DataInicio = New Date(2024, 3, 5), .ConverterMP3 = True, .ApagarConvertido = True, .ChaveCriptografia = "chave gravacoes", .CriptografarTudo = True})
            Assert.Empty(oRetorno.Excecoes)
            Assert.False(File.Exists(sWav))
            Dim sMp3Convertido As String = sWav.Replace(".wav", ".mp3")
            BOSeguranca.EncriptaDecriptaArquivo(sMp3Convertido & ".TRUEAudio", sMp3Convertido, "chave gravacoes", BOSeguranca.AcaoCriptografia.Decripta, False)
            Dim aMp3 As Byte() = File.ReadAllBytes(sMp3Convertido)
            ' An MPEG frame starts with sync bits: a first byte of 0xFF and the top three bits of
            ' the second byte set.
            Assert.True(aMp3(0) = &HFF AndAlso (aMp3(1) And &HE0) = &HE0)
        Finally
            AudioKhomp.PathAudio = sOriginal
            Directory.Delete(sPasta, True)
            Directory.Delete(sPastaMp3, True)
        End Try
    End Sub

    <Fact>
    Public Sub GravacaoComExtensaoMaiusculaSoSaiDepoisDeVirarMp3()
        ' No database is used; only the per-file conversion runs.
        Dim sPasta As String = Pasta()
        Try
            AudioKhomp.LamePath = "/usr/bin/lame"
            Dim sWav As String = Gravacao(sPasta, "6", "09-50-00", "09-51-00", ".WAV")
            Wav(sWav, 4000, False)
            Dim oRetorno = AudioKhomp.ConverteArquivosEmLote_ConverteArquivo(New AudioKhomp.ParametrosProcessamento With {.ConverterMP3 = True, .ApagarConvertido = True},
                New ArquivoGravacao(sWav), New AudioKhomp.RetornoProcessamentoArquivoAArquivo)
            Assert.Empty(oRetorno.Excecoes)
            Assert.False(File.Exists(sWav))
            ' For an upper-case .WAV, the MP3 name replaces the last three characters, giving a
            ' lower-case mp3.
            Dim aMp3 As Byte() = File.ReadAllBytes(sWav.Substring(0, sWav.Length - 3) & "mp3")
            Assert.True(aMp3(0) = &HFF AndAlso (aMp3(1) And &HE0) = &HE0)
        Finally
            Directory.Delete(sPasta, True)
        End Try
    End Sub

    <Fact>
    Public Sub ExportacaoDeAudioFicaNoAcessoENoChamado()
        Banco.Inicializa()
        Dim oChamado As New BOChamado With {.CodUsuario = 1, .Descricao = "Chamado Gravacoes", .HoraInicio = Now, .Motivo = 1, .MotivoRegistrado = 1, .Relacao = 1, .Situacao = eSituacaoChamado.Missao}
        oChamado.Salva()
        Dim sArquivo As String = "gravacoes-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".mp3"
        AudioExportacao.RegistraExportacaoAudio(47, sArquivo, oChamado.CodChamado)
        ' An export with a blank name.
        AudioExportacao.RegistraExportacaoAudio(47, " ", oChamado.CodChamado)

        ' The access is looked up by user 47 and the exact text naming the file.
        Dim oAcesso As DataTable = DBControl.CarregaDT("SELECT OPERACAO, ESTACAO FROM ACESSOS WHERE COD_USUARIO = 47 AND OBS = 'Foi exportado o arquivo de áudio " & sArquivo & "'", Nothing)
        Assert.Equal(CInt(eOperacaoAcesso.SalvarAudio), CInt(oAcesso.Rows.Cast(Of DataRow).Single()("OPERACAO")))
        ' Single shows the blank-name export left no observation on the call.
        Dim oObs As BOObservacao = BOObservacao.CarregaArray(New FiltroObservacao With {.CodChamado = oChamado.CodChamado}).Single()
        Assert.Equal($"Foi exportado o arquivo de áudio {sArquivo} deste Chamado.", oObs.Obs)
        Assert.Equal(47, oObs.CodUsuario)
    End Sub

End Class
