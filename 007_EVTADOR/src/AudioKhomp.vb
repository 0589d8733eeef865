' Manages recorded call audio stored in a date tree of the form PathAudio\year\MM\dd. It reads WAV
' headers, detects silent recordings by counting distinct sample values, and moves silent or tiny
' files into parallel Silencio and Pequeno trees. It also converts WAV to MP3 through an external
' encoder process and encrypts the results into files ending in .TRUEAudio. ProcessaArquivos
' drives the day-by-day flow: DiretoriosValidos yields sorted day folders, ListaArquivos filters
' the candidate files, and ArquivoExisteEEstaFechado holds back any file another process still has
' open. Failed deletions go into the shared lArquivosApagar queue, which both ProcessaArquivos and
' the ConverteArquivosEmLote_* pair retry after their work.
Imports System.Runtime.InteropServices
Imports TeldeRex

Public Class AudioKhomp

#Region " Atributos "

    ''' <summary>
    ''' Subfolder name under PathAudio for recordings judged silent; ProcessaArquivos treats any
    ''' file whose path starts with PathAudio\DirSilencio as already classified and counts it as
    ''' silent without testing.
    ''' </summary>
    Public Shared DirSilencio As String = "Silencio"
    ''' <summary>
    ''' Subfolder name under PathAudio that receives files at or below the size limit given to
    ''' MoveArquivoPequeno; such files leave the day folder before any silence test or conversion.
    ''' </summary>
    Public Shared DirPequeno As String = "Pequeno"

#End Region

#Region " Construtores "

    ''' <summary>
    ''' Construtor estático
    ''' </summary>
    Shared Sub New()
        ' Shared field initializers run before this body, so both pattern strings are already set
        ' when they are compiled here; the two compiled objects are reused by every ListaArquivos
        ' call.
        regex = New Text.RegularExpressions.Regex(AudioKhomp.PadraoAsterisk, Text.RegularExpressions.RegexOptions.IgnoreCase)
        regexNova = New Text.RegularExpressions.Regex(AudioKhomp.PadraoAsteriskNovo, Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Sub

#End Region

#Region " Propriedades "

    ''' <summary>
    ''' Matches names such as in-100-200-1-2-3.4.wav: a direction word, two word tokens, then four
    ''' digit groups before .wav. IgnoreCase applies, and ListaArquivos drops every file whose name
    ''' matches.
    ''' </summary>
    Private Shared PadraoAsterisk As String = "^(?<contexto>(in|out|internal|external){1})-(?<tel1>(\w+))-(?<tel2>(\w+))-(?<data>(\d+))-(?<hora>(\d+))-(?<thread>(\d+)).(?<conn>(\d+)).wav$"
    ''' <summary>
    ''' Same shape with a second thread.conn pair before .wav, for example
    ''' in-100-200-1-2-3.4-5.6.wav; a file matching either pattern is left out of every listing.
    ''' </summary>
    Private Shared PadraoAsteriskNovo As String = "^(?<contexto>(in|out|internal|external){1})-(?<tel1>(\w+))-(?<tel2>(\w+))-(?<data>(\d+))-(?<hora>(\d+))-(?<thread>(\d+)).(?<conn>(\d+))-(?<thread2>(\d+)).(?<conn2>(\d+)).wav$"
    Private Shared ReadOnly regex As Text.RegularExpressions.Regex
    Private Shared ReadOnly regexNova As Text.RegularExpressions.Regex

    ''' <summary>
    ''' Suffix appended after the full original name when encrypting, so x.mp3 becomes
    ''' x.mp3.TRUEAudio; RemoveExtensaoCriptografia strips it back off.
    ''' </summary>
    Public Const ExtensaoArquivoAudioCriptografado As String = "TRUEAudio"
    ''' <summary>
    ''' Root of the year\MM\dd tree that PathDia builds, DiretoriosValidos(DataInicio) walks and
    ''' MoveArquivoKhomp fills; the Silencio and Pequeno trees sit directly under it.
    ''' </summary>
    Public Shared Property PathAudio As String = "\\srv05.example\TRUERecords"
    ''' <summary>
    ''' Path do executável do LAME
    ''' </summary>
    Public Shared Property LamePath As String
    ''' <summary>
    ''' WavToMp3 passes BitRateMax, BitRateMin and Qualidade to the encoder as -B, -b and -V; being
    ''' Shared, they apply to every conversion in the process.
    ''' </summary>
    Public Shared Property BitRateMax As Integer = 8
    Public Shared Property BitRateMin As Integer = 8
    Public Shared Property Qualidade As Integer = 9
    ''' <summary>
    ''' Shared queue of files whose deletion failed. ProcessaArquivos and
    ''' ConverteArquivosEmLote_ConverteArquivo fill it and retry it at the end of each call; entries
    ''' persist across calls until a delete succeeds.
    ''' </summary>
    Public Shared lArquivosApagar As New ArrayList

#End Region

#Region " Métodos públicos "

    ''' <summary>
    ''' Reads three fields at fixed offsets of the canonical 44-byte WAV header: channel count
    ''' (Int16 at 22), sample rate (Int32 at 24) and bits per sample (Int16 at 34, shown as
    ''' BitRate). Each goes on its own text line. The file is opened read-only and closed in Finally
    ''' even when a read throws, for example on a file shorter than 36 bytes.
    ''' </summary>
    Public Shared Function ExibeInfo(ByVal PathArquivo As String) As String

        Dim stream As New System.IO.FileStream(PathArquivo, IO.FileMode.Open, IO.FileAccess.Read)
        Dim reader As New System.IO.BinaryReader(stream)
        Dim sb As New System.Text.StringBuilder

        Try
            sb.AppendFormat("Arquivo: {1}{0}", vbNewLine, PathArquivo)
            stream.Position = 22
            sb.AppendFormat("Canais: {1}{0}", vbNewLine, reader.ReadInt16.ToString)
            stream.Position = 24
            sb.AppendFormat("SampleRate: {1}{0}", vbNewLine, reader.ReadInt32.ToString)
            stream.Position = 34
            sb.AppendFormat("BitRate: {1}{0}", vbNewLine, reader.ReadInt16.ToString)

        Finally
            reader.Close()
            stream.Close()
            stream.Dispose()
        End Try
        reader = Nothing
        stream = Nothing
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Reads the little-endian Int16 at intPos and, when nonzero, returns its bitwise complement
    ''' with the lowest bit set; zero stays zero. Example: bytes 02 00 give 2, Not 2 is -3, Or 1
    ''' keeps -3; bytes 03 00 give 3, Not 3 is -4, Or 1 gives -3. So each pair 2k and 2k+1 maps to
    ''' the same value -2k-1, and TestaSilencio counts these merged values.
    ''' </summary>
    Private Shared Function ComplementToSigned(ByRef bytArr() As Byte, ByVal intPos As Integer) As Int16

        Dim sglConverte As Int16 = BitConverter.ToInt16(bytArr, intPos)
        If sglConverte <> 0 Then
            sglConverte = Convert.ToInt16((Not sglConverte) Or &H1)
        End If
        Return sglConverte

    End Function

    ''' <summary>
    ''' Throws an ApplicationException naming the file unless the header says mono, 8000 Hz and 8
    ''' bits per sample. It then reads the audio after byte 44 as consecutive two-byte values
    ''' through ComplementToSigned. It returns False as soon as more than 25 distinct values have
    ''' appeared, and True only after the whole block holds 25 or fewer.
    ''' </summary>
    Public Shared Function TestaSilencio(ByVal PathArquivo As String, Optional ByVal TamanhoMinimo As Integer? = Nothing) As Boolean

        Dim fs As IO.FileStream = Nothing
        Dim br As IO.BinaryReader = Nothing

        Try
            fs = New IO.FileStream(PathArquivo, IO.FileMode.Open, IO.FileAccess.Read)
            ' The upper bound equals the data size after the 44-byte header, so the array covers
            ' the whole audio block plus one element; bytes that Read does not fill stay zero.
            Dim bytArr(CInt((fs.Length - 44)) + 1 - 1) As Byte
            br = New IO.BinaryReader(fs)
            Dim sglValor As Int16
            Dim intPos As Integer
            Dim lstValor As New List(Of Integer)
            Dim bSilencio As Boolean = True

            ' Lê as informações do cabeçalho do arquivo WAV
            intPos = 0

            ' Offsets 22, 24 and 34 are the channel, sample-rate and bits-per-sample fields of the
            ' canonical WAV header; each check throws before any audio is read.
            fs.Position = 22
            If (br.ReadInt16 <> 1) Then Throw New ApplicationException(String.Format("Arquivo '{0}' não pode ter o silêncio testado, pois possui mais de um canal.", PathArquivo))
            fs.Position = 24
            If (br.ReadInt32 <> 8000) Then Throw New ApplicationException(String.Format("Arquivo '{0}' não pode ter o silêncio testado, pois possui SampleRate diferente de 8000.", PathArquivo))
            fs.Position = 34
            If (br.ReadInt16 <> 8) Then Throw New ApplicationException(String.Format("Arquivo '{0}' não pode ter o silêncio testado, pois possui BitRate diferente de 8.", PathArquivo))
            fs.Position = 44

            ' Lê a parte de áudio do arquivo WAV
            fs.Read(bytArr, 0, bytArr.Length)

            ' Dados do arquivo
            Do While (intPos < (bytArr.Length - 1))
                ' The loop runs only while a full pair remains (intPos < Length - 1), so an odd
                ' trailing byte is never read; stepping by 2 makes each value span two bytes.
                sglValor = AudioKhomp.ComplementToSigned(bytArr, intPos)
                If (Not lstValor.Contains(sglValor)) Then
                    lstValor.Add(sglValor)
                    ' The 26th distinct value ends the scan early with bSilencio False; the list
                    ' therefore never holds more than 26 entries, keeping Contains cheap.
                    If (lstValor.Count > 25) Then
                        bSilencio = False
                        Exit Do
                    End If
                End If
                intPos = intPos + 2
            Loop

            ' Closed explicitly because Return leaves the Try; the Catch path repeats the same
            ' cleanup before rethrowing.
            br.Close()
            br = Nothing
            fs.Close()
            fs.Dispose()
            fs = Nothing

            Return bSilencio
        Catch ex As Exception
            ' Cleanup errors are swallowed so that Throw re-raises the original exception with its
            ' stack, not a close failure.
            Try
                If br IsNot Nothing Then
                    br.Close()
                    br = Nothing
                End If
                If fs IsNot Nothing Then
                    fs.Close()
                    fs.Dispose()
                    fs = Nothing
                End If
            Catch
            End Try
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Moves the file into the Pequeno tree and returns True when its size is at most TamanhoMinimo
    ''' bytes; with the default 0 only empty files move. ProcessaArquivos passes 1200, so a
    ''' 1200-byte file moves and a 1201-byte file stays. Errors from FileInfo or the move propagate.
    ''' </summary>
    Public Shared Function MoveArquivoPequeno(ByVal PathArquivo As String, Optional ByVal TamanhoMinimo As Integer = 0) As Boolean
        Try
            Dim fi As New IO.FileInfo(PathArquivo)
            If (fi.Length <= TamanhoMinimo) Then
                MoveArquivoKhomp(DirPequeno, PathArquivo)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Scans only the top level of DirPath for *.wav and keeps files last written before DataLimite
    ''' that TestaSilencio judges silent, returning their paths. With Apagar, those files are also
    ''' deleted through RemoveArquivo. A per-file failure, such as a stereo file, is appended to
    ''' Erros with a dashed separator, and the scan goes on.
    ''' </summary>
    Public Shared Function DetectaArquivoSilencio(ByVal DirPath As String, ByVal Apagar As Boolean, ByVal DataLimite As DateTime, ByRef Erros As String) As String()

        Dim sbErros As New System.Text.StringBuilder
        Dim arrSilencios As New ArrayList
        Try
            ' Lista todos os arquivos existentes no diretório
            Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing
            Try
                ' A listing error is swallowed and leaves files as Nothing; the For Each then
                ' raises, the outer Catch writes that to Erros, and the method returns an empty
                ' array.
                files = My.Computer.FileSystem.GetFiles(DirPath, FileIO.SearchOption.SearchTopLevelOnly, "*.wav")
            Catch ex As Exception
                ' Erro comum quando tem pasta SYS sem acesso
            End Try
            For Each FileName As String In files
                Try
                    ' The date test comes first and AndAlso short-circuits, so TestaSilencio opens
                    ' only files older than DataLimite.
                    If (IO.File.GetLastWriteTime(FileName) < DataLimite AndAlso AudioKhomp.TestaSilencio(FileName, 1200)) Then
                        arrSilencios.Add(FileName)
                        If (Apagar) Then
                            AudioKhomp.RemoveArquivo(FileName)
                        End If
                    End If
                Catch ex As Exception
                    sbErros.AppendFormat("{1}{0}- - - - - - - - - - - - - -{0}", vbNewLine, ex.ToString)
                End Try
            Next
        Catch ex As Exception
            sbErros.AppendFormat("{1}{0}", vbNewLine, ex.ToString)
        End Try

        Erros = sbErros.ToString
        ' ToArray(GetType(String)) produces a String() array, empty when nothing matched or the
        ' listing failed.
        Return arrSilencios.ToArray(GetType(String))

    End Function

    ''' <summary>
    ''' Runs the encoder at LamePath as a hidden child process and waits for it. Exit code 0 is
    ''' success; any other code raises with the process's standard error text. On success the MP3
    ''' receives the WAV's last write time, which later reuse checks compare. Every failure,
    ''' including the validations, is rewrapped as an ApplicationException naming the WAV.
    ''' </summary>
    Public Shared Sub WavToMp3(ByVal PathArquivoWAV As String, ByVal PathArquivoMP3 As String)
        ' Validações
        Try
            If String.IsNullOrEmpty(AudioKhomp.LamePath) OrElse Not IO.File.Exists(AudioKhomp.LamePath) Then _
                Throw New ApplicationException("Arquivo LAME não definido, não encontrado ou sem permissão de acesso!")
            If Not IO.File.Exists(PathArquivoWAV) Then _
                Throw New ApplicationException(String.Format("Arquivo WAV '{0}' inexistente ou sem permissões de acesso!", PathArquivoWAV))

            ' Captured before encoding so the MP3 can be stamped with exactly the WAV's time;
            ' ProcessaArquivos and the batch conversion treat equal times as proof that an
            ' existing MP3 came from this WAV.
            Dim dtUltimaGravacao As DateTime = IO.File.GetLastWriteTime(PathArquivoWAV)

            Dim pr As New Process
            Dim srError As IO.StreamReader = Nothing
            Try
                pr.StartInfo.FileName = AudioKhomp.LamePath
                ' -a downmixes to mono, -m mono sets mono output, -V takes Qualidade, and -B/-b
                ' bound the bitrate with BitRateMax/BitRateMin; both paths are quoted so spaces
                ' survive. With the defaults the call carries -V 9 -B 8 -b 8.
                pr.StartInfo.Arguments = String.Format("--silent -a -m mono -V {4} -B {3} -b {2} ""{0}"" ""{1}""", PathArquivoWAV, PathArquivoMP3, AudioKhomp.BitRateMin.ToString, AudioKhomp.BitRateMax.ToString, AudioKhomp.Qualidade.ToString)
                pr.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                ' Redirecting standard error requires UseShellExecute False; the error stream is
                ' the only output read, and only to build the failure message.
                pr.StartInfo.RedirectStandardError = True
                pr.StartInfo.UseShellExecute = False
                pr.StartInfo.ErrorDialog = False
                pr.StartInfo.CreateNoWindow = True
                pr.Start()
                srError = pr.StandardError
                pr.WaitForExit()
                Dim exRetorno As ApplicationException = Nothing
                If (pr.ExitCode = 0) Then
                    IO.File.SetLastWriteTime(PathArquivoMP3, dtUltimaGravacao)
                Else
                    ' ReadToEnd after WaitForExit collects the encoder's whole error stream as the
                    ' exception text.
                    exRetorno = New ApplicationException(srError.ReadToEnd)
                End If
                srError.Close()
                srError.Dispose()
                srError = Nothing
                ' Thrown only after the reader is closed; the outer Catch wraps it again, so
                ' callers find the encoder text inside the outer message.
                If (exRetorno IsNot Nothing) Then Throw exRetorno
            Finally
                If srError IsNot Nothing Then srError.Close()
                pr.Dispose()
            End Try

        Catch ex As Exception
            ' ex.ToString is embedded in the message rather than attached as InnerException, so
            ' callers receive one flat exception carrying the full chain as text.
            Throw New ApplicationException(String.Format("Erro ao converter o arquivo WAV ""{0}"":{1}{2}", PathArquivoWAV, vbNewLine, ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Runs ConverteDir over each path in order and joins their error texts with newlines. A clean
    ''' directory still contributes an empty line, so the result is non-empty whenever DirPaths has
    ''' entries. A failure outside ConverteDir is added to the text rather than thrown.
    ''' </summary>
    Public Shared Function ConverteDirs(ByVal DirPaths As String(), ByVal ApagarOriginal As Boolean, ByVal DataLimite As DateTime?) As String

        Dim sbErros As New System.Text.StringBuilder
        Try
            For Each sDirPath As String In DirPaths
                sbErros.AppendFormat("{1}{0}", vbNewLine, AudioKhomp.ConverteDir(sDirPath, ApagarOriginal, DataLimite))
            Next
        Catch ex As Exception
            sbErros.AppendFormat("{1}{0}", vbNewLine, ex.ToString)
        End Try

        Return sbErros.ToString

    End Function

    ''' <summary>
    ''' Realiza conversão dos arquivos do diretório fornecido.
    ''' </summary>
    Public Shared Function ConverteDir(ByVal DirPath As String, ByVal ApagarOriginal As Boolean, ByVal DataLimite As DateTime?) As String

        Dim sbErros As New System.Text.StringBuilder
        Try
            ' Lista todos os arquivos existentes no diretório
            Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing
            Try
                ' As in DetectaArquivoSilencio, a swallowed listing error leaves files as Nothing,
                ' and the outer Catch reports the resulting failure in the returned text.
                files = My.Computer.FileSystem.GetFiles(DirPath, FileIO.SearchOption.SearchTopLevelOnly, "*.wav")
            Catch ex As Exception
                ' Erro comum quando tem pasta SYS sem acesso
            End Try
            For Each FileName As String In files
                Try

                    ' Converte os arquivos WAV para MP3 usando o aplicativo LAME
                    ' Cria string de conversão
                    If Not DataLimite.HasValue OrElse (IO.File.GetLastWriteTime(FileName) < DataLimite.Value) Then

                        ' Replaces the last three characters with mp3: a\x.wav becomes a\x.mp3,
                        ' and X.WAV becomes X.mp3.
                        Dim PathConvertido As String = String.Format("{0}mp3", FileName.Substring(0, FileName.Length - 3))

                        ' Converte o arquivo
                        AudioKhomp.WavToMp3(FileName, PathConvertido)
                        ' The WAV is removed only after WavToMp3 returned without throwing, so a
                        ' failed conversion keeps the original.
                        If (ApagarOriginal) Then
                            ' Apaga arquivo original
                            AudioKhomp.RemoveArquivo(FileName)
                        End If

                    End If

                Catch ex As Exception
                    sbErros.AppendFormat("{1}{0}- - - - - - - - - - - - - -{0}", vbNewLine, ex.ToString)
                End Try
            Next
        Catch ex As Exception
            sbErros.AppendFormat("{1}{0}", vbNewLine, ex.ToString)
        End Try

        Return sbErros.ToString

    End Function

    ''' <summary>
    ''' Strips a trailing .TRUEAudio first, then returns the text after the last dot. For example,
    ''' x.mp3.TRUEAudio gives mp3, x.wav gives wav, and a name without dots gives an empty string. A
    ''' dot in a folder name counts too: a\b.c\file yields c\file.
    ''' </summary>
    Public Shared Function ExtensaoOriginal(ByVal NomeArquivo As String) As String
        NomeArquivo = RemoveExtensaoCriptografia(NomeArquivo)
        If NomeArquivo.Contains(".") Then
            Return NomeArquivo.Substring(NomeArquivo.LastIndexOf(".") + 1)
        Else
            Return String.Empty
        End If
    End Function

    Public Shared Function RemoveExtensaoCriptografia(ByVal NomeArquivo As String) As String
        ' EndsWith here is case-sensitive, so x.trueaudio is returned unchanged.
        If NomeArquivo.EndsWith(String.Format(".{0}", AudioKhomp.ExtensaoArquivoAudioCriptografado)) Then
            Return NomeArquivo.Substring(0, NomeArquivo.LastIndexOf("."))
        Else
            Return NomeArquivo
        End If
    End Function

    ''' <summary>
    ''' Builds PathAudio\year\MM\dd, padding month and day to two digits (month 3 becomes 03) but
    ''' leaving the year as is; this is the layout MoveArquivoKhomp creates and DiretoriosValidos
    ''' walks.
    ''' </summary>
    Public Shared Function PathDia(ByVal Data As Date) As String
        Return IO.Path.Combine(IO.Path.Combine(IO.Path.Combine(AudioKhomp.PathAudio, Data.Year.ToString), Data.Month.ToString.PadLeft(2, "0"c)), Data.Day.ToString.PadLeft(2, "0"c))
    End Function

    ''' <summary>
    ''' Finds the latest closed file written after Semente. Day folders from Semente's date onward
    ''' are walked from the last in sorted order backwards. In the first folder holding any
    ''' qualifying file, the one with the greatest last write time is returned at once. A file
    ''' qualifies when it is newer than the running maximum, its size is within the optional
    ''' inclusive bounds, and it is closed. The result is empty when none qualifies; per-file errors
    ''' are ignored and other errors are wrapped.
    ''' </summary>
    Public Shared Function NomeUltimoArquivoFechadoEncontrado(ByVal Semente As DateTime, ByVal TamanhoMinino As Integer?, ByVal TamanhoMaximo As Integer?) As String

        Try

            Dim arrDirs As String() = AudioKhomp.DiretoriosValidos(New DateTime(Semente.Year, Semente.Month, Semente.Day))
            Dim coll As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
            Dim d As DateTime = Semente
            Dim bEncontrou As Boolean = False
            Dim sFileName As String = String.Empty
            For iDir As Integer = arrDirs.Length - 1 To 0 Step -1
                coll = My.Computer.FileSystem.GetFiles(arrDirs(iDir), FileIO.SearchOption.SearchTopLevelOnly, "*.*")
                For Each FileName As String In coll
                    Try
                        Dim fi As New IO.FileInfo(FileName)
                        ' d starts at Semente and rises to each accepted file's time, so a later
                        ' file in the same folder must be strictly newer to replace the choice; on
                        ' equal times the first one listed wins.
                        If (fi.LastWriteTime > d) AndAlso
                            (Not TamanhoMinino.HasValue OrElse TamanhoMinino.Value <= fi.Length) AndAlso
                            (Not TamanhoMaximo.HasValue OrElse TamanhoMaximo.Value >= fi.Length) Then

                            If AudioKhomp.ArquivoExisteEEstaFechado(FileName) Then
                                bEncontrou = True
                                d = fi.LastWriteTime
                                sFileName = FileName
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
                ' An earlier folder is searched only when every later folder had no match, so a
                ' newer file in an earlier folder is never reached.
                If bEncontrou Then Return sFileName
            Next

            Return String.Empty

        Catch ex As Exception
            Throw New ApplicationException("Erro durante a pesquisa do arquivo mais recente", ex)
        End Try

    End Function

    ''' <summary>
    ''' Gera os diretórios válidos entre a data fornecida e os diretórios existentes no File System.
    ''' </summary>
    ''' <param name="DataInicio">Data de início da listagem</param>
    Public Shared Function DiretoriosValidos(ByVal DataInicio As DateTime) As String()
        ' Filters three folder levels by number: year at least DataInicio's year, month not before
        ' DataInicio's month, and day not before DataInicio's date; folder names that are not
        ' integers are skipped at every level. Example: starting on day 10 of month 5 keeps 05\10,
        ' 05\11 and 06\01, but not 05\09 or 04\30.
        Try

            Dim arrDias As New ArrayList
            Dim intAno, intMes, intDia As Integer

            ' Pesquisa anos
            For Each sDirAno As String In My.Computer.FileSystem.GetDirectories(AudioKhomp.PathAudio, FileIO.SearchOption.SearchTopLevelOnly, "*")
                If (Integer.TryParse(IO.Path.GetFileName(sDirAno), intAno)) AndAlso (intAno >= DataInicio.Year) Then

                    For Each sDirMes As String In My.Computer.FileSystem.GetDirectories(sDirAno, FileIO.SearchOption.SearchTopLevelOnly, "*")
                        ' New DateTime needs a month from 1 to 12; a numeric month folder outside
                        ' that range throws here, outside the inner Try, and the whole listing
                        ' ends with the wrapped exception.
                        If (Integer.TryParse(IO.Path.GetFileName(sDirMes), intMes)) AndAlso (DateTime.Compare(New DateTime(intAno, intMes, 1), New DateTime(DataInicio.Year, DataInicio.Month, 1)) >= 0) Then

                            ' Pesquisa dias
                            For Each sDirDia As String In My.Computer.FileSystem.GetDirectories(sDirMes, FileIO.SearchOption.SearchTopLevelOnly, "*")
                                If (Integer.TryParse(IO.Path.GetFileName(sDirDia), intDia)) Then
                                    ' tenta adicionar os dias
                                    Try
                                        ' Impossible dates such as day 31 in month 02 make the
                                        ' constructor throw; the inner Catch drops just that
                                        ' folder.
                                        If (DateTime.Compare(New DateTime(intAno, intMes, intDia), New DateTime(DataInicio.Year, DataInicio.Month, DataInicio.Day)) >= 0) Then
                                            arrDias.Add(sDirDia)
                                        End If
                                    Catch ex As Exception
                                        ' Não exibe exceção caso a data não seja formada de forma correta
                                    End Try
                                End If

                            Next

                        End If
                    Next

                End If
            Next

            ' Ordena
            Dim returnValue As String() = arrDias.ToArray(GetType(String))
            ' Array.Sort compares the full paths as strings. That matches date order when month
            ' and day names have two digits, as PathDia and MoveArquivoKhomp create them; a folder
            ' named 7 would sort after 10.
            System.Array.Sort(returnValue)

            Return returnValue

        Catch ex As Exception
            Throw New ApplicationException("Erro durante a listagem dos diretórios válidos", ex)
        End Try
    End Function

    ''' <summary>
    ''' Gera os diretórios válidos entre a data System.DateTime, fornecida pelo usuário, e os diretórios existentes no File System.
    ''' </summary>
    ''' <param name="prmDataInicio">Data de início da listagem</param>
    ''' <param name="prmDataFim">Data de fim da listagem</param>
    ''' <remarks>
    ''' Estes diretórios serão usados durante o processo de conversão dos audios acompanhados
    ''' </remarks>
    Public Shared Function DiretoriosValidos(ByVal prmPathAudio As String, ByVal prmDataInicio As DateTime, ByVal prmDataFim As DateTime) As String()
        ' Works like the other overload but is rooted at prmPathAudio and bounded on both sides,
        ' inclusive. It keeps years between the two years, months from the start month through the
        ' end month, and days between the two dates. The time parts of both parameters are
        ' ignored.
        Try

            Dim arrDias As New ArrayList
            Dim intAno, intMes, intDia As Integer
            Dim dtTemp As DateTime

            ' Pesquisa anos
            For Each sDirAno As String In My.Computer.FileSystem.GetDirectories(prmPathAudio, FileIO.SearchOption.SearchTopLevelOnly, "*")
                If (Integer.TryParse(IO.Path.GetFileName(sDirAno), intAno)) AndAlso (intAno >= prmDataInicio.Year And intAno <= prmDataFim.Year) Then

                    ' Pesquisa meses
                    For Each sDirMes As String In My.Computer.FileSystem.GetDirectories(sDirAno, FileIO.SearchOption.SearchTopLevelOnly, "*")
                        If (Integer.TryParse(IO.Path.GetFileName(sDirMes), intMes)) Then
                            ' As in the other overload, a numeric month folder outside 1 to 12
                            ' throws here and fails the whole call.
                            dtTemp = New DateTime(intAno, intMes, 1)

                            ' The month must be on or after the start month and before the first
                            ' day of the month after prmDataFim. For an end in month 12, DateAdd
                            ' rolls into January of the next year, so December still passes.
                            If (DateTime.Compare(dtTemp, New DateTime(prmDataInicio.Year, prmDataInicio.Month, 1)) >= 0) And _
                            (DateTime.Compare(dtTemp, DateAdd("m", 1, New DateTime(prmDataFim.Year, prmDataFim.Month, 1))) < 0) Then

                                ' Pesquisa dias
                                For Each sDirDia As String In My.Computer.FileSystem.GetDirectories(sDirMes, FileIO.SearchOption.SearchTopLevelOnly, "*")
                                    If (Integer.TryParse(IO.Path.GetFileName(sDirDia), intDia)) Then
                                        ' tenta adicionar os dias
                                        Try
                                            ' dtTemp is reused for the full day; an impossible day
                                            ' number throws and is skipped by the inner Catch.
                                            dtTemp = New DateTime(intAno, intMes, intDia)
                                            If (DateTime.Compare(dtTemp, New DateTime(prmDataInicio.Year, prmDataInicio.Month, prmDataInicio.Day)) >= 0) And _
                                            (DateTime.Compare(dtTemp, New DateTime(prmDataFim.Year, prmDataFim.Month, prmDataFim.Day)) <= 0) Then

                                                arrDias.Add(sDirDia)

                                            End If
                                        Catch ex As Exception
                                            ' Não exibe exceção caso a data não seja formada de forma correta
                                        End Try
                                    End If

                                Next

                            End If

                        End If
                    Next

                End If
            Next

            ' Ordena
            Dim returnValue As String() = arrDias.ToArray(GetType(String))
            ' Same string sort as the other overload; callers process day folders in this order.
            System.Array.Sort(returnValue)

            Return returnValue

        Catch ex As Exception
            Throw New ApplicationException("Erro durante a listagem dos diretórios válidos", ex)
        End Try
    End Function

    ''' <summary>
    ''' Creates the folder only when absent; CreateDirectory also creates any missing parent
    ''' folders.
    ''' </summary>
    Public Shared Sub CriaDiretorio(ByVal sPath As String)
        If Not IO.Directory.Exists(sPath) Then IO.Directory.CreateDirectory(sPath)
    End Sub

    ''' <summary>
    ''' Moves a recording into PathAudio\SubDiretorioRaiz\year\MM\dd and keeps its file name. The
    ''' date comes from ArquivoGravacao's start time, else its end time; with neither, it throws
    ''' before touching the disk. Each folder level is created when missing. The new full path is
    ''' returned so ProcessaArquivos can record where a silent file went. File.Move throws if the
    ''' destination name already exists.
    ''' </summary>
    Public Shared Function MoveArquivoKhomp(ByVal SubDiretorioRaiz As String, ByVal Arquivo As String) As String
        Dim ag As New ArquivoGravacao(Arquivo)
        Dim dt As Date
        If ag.HorarioInicio.HasValue Then
            dt = ag.HorarioInicio.Value.Date
        ElseIf ag.HorarioFim.HasValue Then
            dt = ag.HorarioFim.Value.Date
        Else
            Throw New ApplicationException("Não foi possível determinar o horário do arquivo")
        End If
        Dim sDirInstalacao As String = IO.Path.Combine(AudioKhomp.PathAudio, SubDiretorioRaiz)
        AudioKhomp.CriaDiretorio(sDirInstalacao)
        Dim sDirAno As String = IO.Path.Combine(sDirInstalacao, dt.Year.ToString)
        AudioKhomp.CriaDiretorio(sDirAno)
        Dim sDirMes As String = IO.Path.Combine(sDirAno, dt.Month.ToString.PadLeft(2, "0"c))
        AudioKhomp.CriaDiretorio(sDirMes)
        Dim sDirDia As String = IO.Path.Combine(sDirMes, dt.Day.ToString.PadLeft(2, "0"c))
        AudioKhomp.CriaDiretorio(sDirDia)
        Dim sFileName As String = IO.Path.Combine(sDirDia, System.IO.Path.GetFileName(Arquivo))
        IO.File.Move(Arquivo, sFileName)
        Return sFileName
    End Function

    ''' <summary>
    ''' Walks every day folder from Param.DataInicio's date onward, oldest first. Fase1 classifies
    ''' the folder's WAV, MP3 and encrypted files together with its Silencio twin: small, silent and
    ''' open WAVs are set aside and the rest optionally converted. Fase2 encrypts when a key is
    ''' given. Fase3 retries queued deletions. Per-file errors are collected in Excecoes with their
    ''' phase tag and do not stop the run; errors outside those blocks, such as listing failures,
    ''' propagate.
    ''' </summary>
    Public Shared Function ProcessaArquivos(ByVal Param As ParametrosProcessamento) As RetornoProcessamento

        Static Executando As Integer = 0

        Dim ret As New RetornoProcessamento

        Executando = Executando + 1

        ' Excecoes and ArquivosMudos are created up front, so the returned object always carries
        ' lists, possibly empty, and the Nullable times start as Nothing.
        ret.Excecoes = New List(Of Exception)

        With ret
            .UltimoArquivoMudo = Nothing
            .UltimoArquivoEncontrado = Nothing
            .UltimoArquivoValido = Nothing
            .ArquivosMudosConsecutivos = 0
            .ArquivosMudos = New List(Of String)
        End With

        Try

            ' Prepara o caminho do diretório de silêncio
            Dim sDirSilencio As Object = IO.Path.Combine(AudioKhomp.PathAudio, AudioKhomp.DirSilencio)

            ' Monta os diretórios que possuem os arquivos a serem processados
            Dim arrDirs As String() = AudioKhomp.DiretoriosValidos(Param.DataInicio.Date)

            ' The counters in ret carry across folders, so ArquivosMudosConsecutivos ends as the
            ' length of the final run of silent files over the whole range, not per folder.
            For iDir As Integer = 0 To (arrDirs.Length - 1)

                ' Pesquisa um diretório específico
                Dim sDirPath As String = arrDirs(iDir)

                ' Pesquisa arquivos com extensão "WAV" e "MP3"
                Dim lstFiles As List(Of String) = AudioKhomp.ListaArquivos(sDirPath, "wav;mp3;" & AudioKhomp.ExtensaoArquivoAudioCriptografado)
                Dim lstArquivos As New List(Of ArquivoGravacao)

                ' ListaArquivos returns a list or throws, and it has already dropped names
                ' matching the two raw patterns.
                If (lstFiles IsNot Nothing) Then

                    ' Trasnformar os arquivos na classe "AquivoGravacao" para ordenar
                    Dim sFileName As String

                    For Each sFileName In lstFiles
                        ' Wrapping names in ArquivoGravacao supplies HorarioInicio and the
                        ' ordering that Sort uses below.
                        lstArquivos.Add(New ArquivoGravacao(sFileName))
                    Next

                    ' Verifica se há diretório paralelo de áudios mudos
                    Dim sDirPathSilencio As String = sDirPath.Replace(AudioKhomp.PathAudio, sDirSilencio)
                    ' The twin folder is found by replacing the PathAudio prefix with
                    ' PathAudio\Silencio, so PathAudio\yyyy\MM\dd maps to
                    ' PathAudio\Silencio\yyyy\MM\dd; its files join this day's list before
                    ' sorting.
                    If (IO.Directory.Exists(sDirPathSilencio)) Then

                        ' Lista arquivos com extensão WAV e MP3
                        lstFiles = AudioKhomp.ListaArquivos(sDirPathSilencio, "wav;mp3;" & AudioKhomp.ExtensaoArquivoAudioCriptografado)
                        For Each sFileName In lstFiles
                            lstArquivos.Add(New ArquivoGravacao(sFileName))
                        Next

                    End If

                    ' Ordena os arquivos
                    lstArquivos.Sort()

                    ' After Sort, silent files from the twin folder are interleaved with the day's
                    ' other files, so the consecutive count follows ArquivoGravacao order rather
                    ' than folder origin.
                    For Each ag As ArquivoGravacao In lstArquivos

                        Try

                            ' A path starting with the Silencio root marks a file moved there
                            ' earlier; it counts as silent without any test.
                            If ag.NomeArquivo.StartsWith(sDirSilencio) Then

                                ' Arquivo já está no diretório de silêncio
                                ret.ArquivosMudos.Add(ag.NomeArquivo)
                                ' This counter grows for each silent file and is reset to 0 by
                                ' each non-silent WAV or non-WAV file; open WAVs and those moved
                                ' as small leave it unchanged.
                                ret.ArquivosMudosConsecutivos += 1

                                ' Verifica o maior horário de arquivo mudo
                                If ag.HorarioInicio.HasValue Then
                                    If ret.UltimoArquivoMudo.HasValue Then
                                        ' Keeps the latest start time among silent files; a file
                                        ' without a start time leaves UltimoArquivoMudo as it was.
                                        If (DateTime.Compare(ret.UltimoArquivoMudo.Value, ag.HorarioInicio.Value) < 0) Then ret.UltimoArquivoMudo = ag.HorarioInicio
                                    Else
                                        ret.UltimoArquivoMudo = ag.HorarioInicio
                                    End If
                                End If

                            ElseIf ag.NomeArquivo.ToUpper.EndsWith("WAV") Then

                                ' Arquivo está fora do diretório de silêncio
                                ' Existe? Está fechado?
                                If AudioKhomp.ArquivoExisteEEstaFechado(ag.NomeArquivo) Then

                                    ' Verifica tamanho
                                    If Not AudioKhomp.MoveArquivoPequeno(ag.NomeArquivo, 1200) Then

                                        ' Procura áudio mudo
                                        If Param.TestarSilencio AndAlso AudioKhomp.TestaSilencio(ag.NomeArquivo, 1200) Then

                                            ' Arquivo é mudo. Move arquivo para diretório mudo
                                            ret.ArquivosMudos.Add(MoveArquivoKhomp(AudioKhomp.DirSilencio, ag.NomeArquivo))
                                            ' Reached only for a closed WAV larger than 1200 bytes
                                            ' that TestaSilencio judged silent. Smaller files
                                            ' already went to the Pequeno tree, and open files
                                            ' wait for a later run. A TestaSilencio exception, for
                                            ' example on a stereo file, lands in Excecoes and the
                                            ' file stays put.
                                            ret.ArquivosMudosConsecutivos += 1

                                            ' Verifica o maior horário de arquivo mudo
                                            If ag.HorarioInicio.HasValue Then
                                                If ret.UltimoArquivoMudo.HasValue Then
                                                    If (DateTime.Compare(ret.UltimoArquivoMudo.Value, ag.HorarioInicio.Value) < 0) Then ret.UltimoArquivoMudo = ag.HorarioInicio
                                                Else
                                                    ret.UltimoArquivoMudo = ag.HorarioInicio
                                                End If
                                            End If

                                        Else

                                            ' Arquivo não é mudo

                                            ' Conta consecutivos
                                            ret.ArquivosMudosConsecutivos = 0

                                            ' Verifica maior horário de arquivo não-mudo
                                            If ag.HorarioInicio.HasValue Then
                                                ' Same latest-time tracking as for silent files,
                                                ' here for WAVs kept as valid recordings.
                                                If ret.UltimoArquivoValido.HasValue Then
                                                    If (DateTime.Compare(ret.UltimoArquivoValido.Value, ag.HorarioInicio.Value) < 0) Then ret.UltimoArquivoValido = ag.HorarioInicio
                                                Else
                                                    ret.UltimoArquivoValido = ag.HorarioInicio
                                                End If
                                            End If

                                            If Param.ConverterMP3 Then

                                                ' Same naming rule as ConverteDir: the last three
                                                ' characters become mp3.
                                                Dim sPathMP3 As String = String.Format("{0}mp3", ag.NomeArquivo.Substring(0, ag.NomeArquivo.Length - 3))
                                                Dim bUsaAntigo As Boolean = False

                                                ' An existing MP3 is examined only when
                                                ' ApagarConvertido is set. Equal last write times
                                                ' mean WavToMp3 stamped it from this WAV, so it is
                                                ' reused; different times mark it stale, and it is
                                                ' deleted before re-encoding. Without
                                                ' ApagarConvertido the WAV is always encoded again
                                                ' to the same path.
                                                If Param.ApagarConvertido AndAlso IO.File.Exists(sPathMP3) Then
                                                    ' Errors reading either time are ignored and leave
                                                    ' bUsaAntigo False, so the file is encoded again.
                                                    Try
                                                        If IO.File.GetLastWriteTime(sPathMP3) <> IO.File.GetLastWriteTime(ag.NomeArquivo) Then
                                                            ' Arquivo MP3 está defasado
                                                            RemoveArquivo(sPathMP3)
                                                        Else
                                                            bUsaAntigo = True
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                End If

                                                If (Not bUsaAntigo) Then
                                                    ' Compacta arquivo
                                                    AudioKhomp.WavToMp3(ag.NomeArquivo, sPathMP3)
                                                End If

                                                ' The WAV is deleted only after the MP3 exists,
                                                ' either reused or freshly encoded. A False result
                                                ' or an exception from RemoveArquivo queues it in
                                                ' lArquivosApagar for Fase3.
                                                If Param.ApagarConvertido Then
                                                    Try
                                                        ' Apaga arquivo original
                                                        If Not RemoveArquivo(ag.NomeArquivo) Then lArquivosApagar.Add(ag.NomeArquivo)
                                                    Catch ex As Exception
                                                        ' Aguarda
                                                        lArquivosApagar.Add(ag.NomeArquivo)
                                                    End Try
                                                End If

                                            Else

                                                ' Não faz nada

                                            End If

                                        End If

                                    End If

                                End If

                            Else

                                ' Arquivo não-wav
                                ret.ArquivosMudosConsecutivos = 0

                                ' Verifica maior horário de arquivo não-mudo
                                If ag.HorarioInicio.HasValue Then
                                    ' MP3 and encrypted files count as valid: they reset the
                                    ' silent run and update UltimoArquivoValido, with nothing else
                                    ' done to them in Fase1.
                                    If ret.UltimoArquivoValido.HasValue Then
                                        If (DateTime.Compare(ret.UltimoArquivoValido.Value, ag.HorarioInicio.Value) < 0) Then ret.UltimoArquivoValido = ag.HorarioInicio
                                    Else
                                        ret.UltimoArquivoValido = ag.HorarioInicio
                                    End If
                                End If

                            End If

                            ' Verifica maior horário de arquivo
                            If ag.HorarioInicio.HasValue Then
                                ' Every file that reached this point updates
                                ' UltimoArquivoEncontrado, including silent, small and still-open
                                ' WAVs.
                                If ret.UltimoArquivoEncontrado.HasValue Then
                                    If DateTime.Compare(ret.UltimoArquivoEncontrado.Value, ag.HorarioInicio.Value) < 0 Then ret.UltimoArquivoEncontrado = ag.HorarioInicio
                                Else
                                    ret.UltimoArquivoEncontrado = ag.HorarioInicio
                                End If
                            End If

                        Catch ex As Exception
                            ' The phase tag and file name go in the message and the original
                            ' exception becomes InnerException; the loop continues with the next
                            ' file.
                            ret.Excecoes.Add(New ApplicationException(String.Format("Fase1 - Arquivo {0}", ag.NomeArquivo), ex))
                        End Try

                    Next

                End If

                ' Fase2 lists the day folder again after Fase1, so it sees MP3s just created and
                ' no longer sees deleted WAVs. With ConverterMP3 off it encrypts WAVs instead.
                If Not String.IsNullOrEmpty(Param.ChaveCriptografia) Then

                    ' Lista arquivos
                    If (Param.ConverterMP3) Then
                        lstFiles = AudioKhomp.ListaArquivos(sDirPath, "mp3")
                    Else
                        lstFiles = AudioKhomp.ListaArquivos(sDirPath, "wav")
                    End If

                    ' Encripta arquivos
                    If (lstFiles IsNot Nothing) Then
                        For Each sFileName As String In lstFiles
                            Try
                                Dim ag As New ArquivoGravacao(sFileName)
                                ' AndAlso binds tighter than OrElse, so CriptografarTudo alone
                                ' suffices; otherwise Placa must be non-blank and the board and
                                ' channel must fall in CriptografarCanais. This three-argument
                                ' check returns False for an empty list, while the batch path
                                ' passes True so that an empty list encrypts everything.
                                If Param.CriptografarTudo OrElse Not String.IsNullOrWhiteSpace(ag.Placa) AndAlso AudioKhomp.IntervaloCanaisE1.EstaNaLista(Param.CriptografarCanais, ag.Placa, ag.Canal) Then
                                    If AudioKhomp.ArquivoExisteEEstaFechado(sFileName) Then
                                        ' Já cria com a extênsão final
                                        Dim sFileNameEncriptado As String = String.Format("{0}.{1}", sFileName, AudioKhomp.ExtensaoArquivoAudioCriptografado)
                                        ' The encrypted copy takes the full name plus .TRUEAudio,
                                        ' for example x.mp3 becomes x.mp3.TRUEAudio. Only then is
                                        ' the plaintext removed, and a failed delete is queued.
                                        BOSeguranca.EncriptaDecriptaArquivo(sFileName, sFileNameEncriptado, Param.ChaveCriptografia, BOSeguranca.AcaoCriptografia.Encripta, False)
                                        Try
                                            If Not RemoveArquivo(sFileName) Then lArquivosApagar.Add(sFileName)
                                        Catch ex As Exception
                                            lArquivosApagar.Add(sFileName)
                                        End Try
                                    End If
                                End If
                            Catch ex As Exception
                                ret.Excecoes.Add(New ApplicationException(String.Format("Fase2 - Arquivo {0}", sFileName), ex))
                            End Try
                        Next
                    End If

                End If

            Next

            ' Fase3 retries every queued deletion, including entries left by earlier calls of
            ' either method, since the queue is Shared. A file still held by another process fails
            ' ArquivoExisteEEstaFechado and stays queued.
            If lArquivosApagar.Count > 0 Then

                Dim alTemp As New ArrayList

                For Each sFileName As String In lArquivosApagar
                    Try
                        If ArquivoExisteEEstaFechado(sFileName) Then
                            If RemoveArquivo(sFileName) Then alTemp.Add(sFileName)
                        End If
                    Catch ex As Exception
                        ret.Excecoes.Add(New ApplicationException(String.Format("Fase3 - Arquivo {0}", sFileName), ex))
                    End Try
                Next

                ' Successes are removed in a second pass because changing an ArrayList while For
                ' Each enumerates it throws.
                For Each sFileName As String In alTemp
                    lArquivosApagar.Remove(sFileName)
                Next
            End If

            Return ret

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' One link number with an inclusive channel range from CanalInicio to CanalFim; a list of
    ''' these selects which recordings are encrypted by board and channel.
    ''' </summary>
    Public Class IntervaloCanaisE1
        Public Link As Integer
        Public CanalInicio As Integer
        Public CanalFim As Integer

        ''' <summary>
        ''' A blank link or channel always gives False, even with prmVerdadeiroSeListaVazia. An
        ''' empty list with that flag gives True. In every other case the string overload decides.
        ''' </summary>
        Public Shared Function EstaNaLista(ByVal Lista As List(Of IntervaloCanaisE1), ByVal Link As String, ByVal Canal As String, ByVal prmVerdadeiroSeListaVazia As Boolean) As Boolean
            If String.IsNullOrWhiteSpace(Link) OrElse String.IsNullOrWhiteSpace(Canal) Then
                Return False
            ElseIf prmVerdadeiroSeListaVazia AndAlso Lista.Count = 0 Then
                Return True
            Else
                Return EstaNaLista(Lista, Link, Canal)
            End If
        End Function

        ''' <summary>
        ''' Both strings must parse as integers, else False; for example, "01" parses to 1 while
        ''' "A1" fails.
        ''' </summary>
        Public Shared Function EstaNaLista(ByVal Lista As List(Of IntervaloCanaisE1), ByVal Link As String, ByVal Canal As String) As Boolean
            Dim iLink, iCanal As Integer
            If Not Integer.TryParse(Link, iLink) OrElse Not Integer.TryParse(Canal, iCanal) Then
                Return False
            Else
                Return EstaNaLista(Lista, iLink, iCanal)
            End If
        End Function

        ''' <summary>
        ''' True when any interval has the same link and contains the channel, bounds included. With
        ''' {Link 1, 5 to 10}, link 1 channel 7 or 10 matches, while channel 11 or link 2 does not.
        ''' An empty list gives False.
        ''' </summary>
        Private Shared Function EstaNaLista(ByVal Lista As List(Of IntervaloCanaisE1), ByVal Link As Integer, ByVal Canal As Integer) As Boolean
            For Each intervalo As IntervaloCanaisE1 In Lista
                If intervalo.Link = Link AndAlso (intervalo.CanalInicio <= Canal And intervalo.CanalFim >= Canal) Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Options read by ProcessaArquivos and the batch methods. DataInicio picks the first day
    ''' folder, and DataFim must have a value for the batch listing because it reads .Value.
    ''' DiretorioArquivosAConverter is the batch root, and an empty or Nothing ChaveCriptografia
    ''' turns encryption off.
    ''' </summary>
    Public Class ParametrosProcessamento
        Public DiretorioArquivosAConverter As String
        Public ConverterMP3 As Boolean
        Public ApagarConvertido As Boolean
        Public ChaveCriptografia As String
        Public DataInicio As DateTime
        Public DataFim As DateTime?
        Public IdentificadorInstalacao As String
        Public CriptografarCanais As List(Of IntervaloCanaisE1)
        Public CriptografarTudo As Boolean
        Public TestarSilencio As Boolean
    End Class

    ''' <summary>
    ''' Result of ProcessaArquivos: the latest start times of silent, valid and all files seen
    ''' (Nothing when none had one), the final run of consecutive silent files, the silent files'
    ''' paths (their new locations when moved in that call) and the per-file exceptions.
    ''' </summary>
    Public Class RetornoProcessamento
        Public UltimoArquivoMudo As DateTime?
        Public UltimoArquivoValido As DateTime?
        Public ArquivosMudosConsecutivos As Integer

        Public UltimoArquivoEncontrado As DateTime?
        Public Excecoes As List(Of Exception)
        Public ArquivosMudos As List(Of String)
    End Class

    ''' <summary>
    ''' Result of the batch conversion. The two Converteu flags describe only the last file
    ''' processed, while the Nro counters accumulate when the same object is passed to successive
    ''' ConverteArquivosEmLote_ConverteArquivo calls.
    ''' </summary>
    Public Class RetornoProcessamentoArquivoAArquivo
        Public NroArqsSelecionados As Integer
        Public Excecoes As List(Of Tuple(Of String, Exception)) = New List(Of Tuple(Of String, Exception))
        Public ConverteuWAVparaMP3 As Boolean
        Public ConverteuMP3paraTrueAudio As Boolean
        Public NroArqsWAVConvertidosParaMP3 As Integer
        Public NroArqsMP3ConvertidosParaTrueAudio As Integer
    End Class

#Region " Conversão de áudios em lote "

    ''' <summary>
    ''' Lists WAV and MP3 files in every day folder between DataInicio and DataFim under
    ''' DiretorioArquivosAConverter, wraps them as ArquivoGravacao, stores the count in
    ''' prmParamRetProc and returns the list. Files ending in .TRUEAudio are not listed, so already
    ''' encrypted recordings are not selected again. Listing errors propagate to the caller.
    ''' </summary>
    Public Shared Function ConverteArquivosEmLote_PegaListaArquivos(prmParamProc As ParametrosProcessamento, prmParamRetProc As RetornoProcessamentoArquivoAArquivo) As List(Of ArquivoGravacao)

        Dim lstArquivos As New List(Of ArquivoGravacao)
        ' DataFim.Value throws when DataFim is Nothing, so the batch needs an end date.
        Dim arrDirs As String() = AudioKhomp.DiretoriosValidos(prmParamProc.DiretorioArquivosAConverter, prmParamProc.DataInicio, prmParamProc.DataFim.Value)

        ' Pesquisa arquivos
        Dim lstFiles As List(Of String)

        For iDir As Integer = 0 To (arrDirs.Length - 1)

            ' Pesquisa um diretório específico
            Dim sDirPath As String = arrDirs(iDir)

            ' Pesquisa arquivos com extensão "WAV" e "MP3"
            lstFiles = AudioKhomp.ListaArquivos(sDirPath, "wav;mp3")

            ' The whole accumulated list is sorted again after each folder, so the returned order
            ' is ArquivoGravacao's ordering across all folders rather than folder by folder.
            If (lstFiles IsNot Nothing) Then

                For Each sFileName As String In lstFiles
                    lstArquivos.Add(New ArquivoGravacao(sFileName))
                Next

                ' Ordena os arquivos
                lstArquivos.Sort()

            End If

        Next

        prmParamRetProc.NroArqsSelecionados = lstArquivos.Count

        Return lstArquivos

    End Function

    ''' <summary>
    ''' Handles one file from the batch list. A closed WAV is converted to MP3 when ConverterMP3 is
    ''' set, the resulting file is encrypted when a key is set, and finally the shared deletion
    ''' queue is retried. After a fresh conversion oAG.NomeArquivo is switched to the MP3 path, so
    ''' the caller's object points at the new file. Errors in each stage are logged to the event log
    ''' and added to Excecoes as a label entry plus the original, and the next stage still runs.
    ''' </summary>
    Public Shared Function ConverteArquivosEmLote_ConverteArquivo(prmParamProc As ParametrosProcessamento, oAG As ArquivoGravacao, objRetProc As RetornoProcessamentoArquivoAArquivo) As RetornoProcessamentoArquivoAArquivo

        ' Reset on each call so the flags describe only this file; the counters are left to
        ' accumulate.
        objRetProc.ConverteuWAVparaMP3 = False
        objRetProc.ConverteuMP3paraTrueAudio = False

        ' Variável que armazena o caminho original
        Dim strArqOriginal As String = oAG.NomeArquivo

        Dim strCaminhoMP3 As String = String.Empty

        Try

            If oAG.NomeArquivo.ToUpper.EndsWith("WAV") Then

                ' Primeiro, vamos transformar em MP3 caso isso esteja previsto e seja possivel 
                If AudioKhomp.ArquivoExisteEEstaFechado(oAG.NomeArquivo) AndAlso prmParamProc.ConverterMP3 Then

                    ' Cria string de conversão
                    strCaminhoMP3 = String.Format("{0}mp3", oAG.NomeArquivo.Substring(0, oAG.NomeArquivo.Length - 3))

                    Dim bUsaAntigo As Boolean = False

                    ' Same reuse rule as ProcessaArquivos: with ApagarConvertido, an MP3 carrying
                    ' the WAV's exact last write time is kept, and one with a different time is
                    ' deleted and encoded again.
                    If prmParamProc.ApagarConvertido AndAlso IO.File.Exists(strCaminhoMP3) Then
                        Try
                            If IO.File.GetLastWriteTime(strCaminhoMP3) <> IO.File.GetLastWriteTime(oAG.NomeArquivo) Then
                                ' Arquivo MP3 está defasado
                                RemoveArquivo(strCaminhoMP3)
                            Else
                                bUsaAntigo = True
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    If (Not bUsaAntigo) Then
                        ' Compacta arquivo
                        AudioKhomp.WavToMp3(oAG.NomeArquivo, strCaminhoMP3)

                        ' The flag and counter change only on a fresh encode; a reused MP3 leaves
                        ' ConverteuWAVparaMP3 False, so NomeArquivo is not switched below.
                        objRetProc.ConverteuWAVparaMP3 = True

                        objRetProc.NroArqsWAVConvertidosParaMP3 += 1
                    End If

                    If prmParamProc.ApagarConvertido Then
                        Try
                            ' Apaga arquivo original
                            If Not RemoveArquivo(oAG.NomeArquivo) Then lArquivosApagar.Add(oAG.NomeArquivo)
                        Catch ex As Exception
                            ' Aguarda
                            lArquivosApagar.Add(oAG.NomeArquivo)
                        End Try
                    End If

                Else

                    ' Não faz nada

                End If

            End If

        Catch ex As Exception
            BOUtil.EventMsg("Converte Arquivos em Lote - Operação: Conversão para MP3 - " & strArqOriginal & " - " & ex.Message, EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
            objRetProc.Excecoes.Add(New Tuple(Of String, Exception)(strArqOriginal, New ApplicationException("Converte Arquivos em Lote - Operação: Conversão para MP3")))
            objRetProc.Excecoes.Add(New Tuple(Of String, Exception)(strArqOriginal, ex))
        End Try

        ' Only a fresh conversion redirects the encryption stage to the MP3; otherwise encryption
        ' works on the file as listed.
        If objRetProc.ConverteuWAVparaMP3 Then oAG.NomeArquivo = strCaminhoMP3

        If Not String.IsNullOrEmpty(prmParamProc.ChaveCriptografia) Then

            Try
                ' No final criptografa os arquivos necessarios
                If (prmParamProc.CriptografarTudo OrElse AudioKhomp.IntervaloCanaisE1.EstaNaLista(prmParamProc.CriptografarCanais, oAG.Placa, oAG.Canal, True)) AndAlso ArquivoExisteEEstaFechado(oAG.NomeArquivo) Then
                    Dim sFileNameEncriptado As String = String.Format("{0}.{1}", oAG.NomeArquivo, AudioKhomp.ExtensaoArquivoAudioCriptografado)
                    BOSeguranca.EncriptaDecriptaArquivo(oAG.NomeArquivo, sFileNameEncriptado, prmParamProc.ChaveCriptografia, BOSeguranca.AcaoCriptografia.Encripta, False)

                    ' Set for any encrypted file, WAV or MP3 alike.
                    objRetProc.ConverteuMP3paraTrueAudio = True

                    objRetProc.NroArqsMP3ConvertidosParaTrueAudio += 1

                    ' Here the plaintext is removed only when ApagarConvertido is set, whereas
                    ' ProcessaArquivos removes it after every encryption.
                    If prmParamProc.ApagarConvertido Then
                        Try
                            If Not RemoveArquivo(oAG.NomeArquivo) Then lArquivosApagar.Add(oAG.NomeArquivo)
                        Catch ex As Exception
                            lArquivosApagar.Add(oAG.NomeArquivo)
                        End Try
                    End If
                End If
            Catch ex As Exception
                BOUtil.EventMsg("Converte Arquivos em Lote - Operação Criptografia - " & strArqOriginal & " - " & ex.Message, EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
                objRetProc.Excecoes.Add(New Tuple(Of String, Exception)(strArqOriginal, New ApplicationException("Converte Arquivos em Lote - Operação Criptografia")))
                objRetProc.Excecoes.Add(New Tuple(Of String, Exception)(strArqOriginal, ex))
            End Try

        End If

        ' Same retry as Fase3 of ProcessaArquivos, run after every file, so entries queued by
        ' either method are retried here too.
        If lArquivosApagar.Count > 0 Then

            Dim alTemp As New ArrayList

            For Each sFileName As String In lArquivosApagar
                Try
                    If ArquivoExisteEEstaFechado(sFileName) Then
                        If RemoveArquivo(sFileName) Then alTemp.Add(sFileName)
                    End If
                Catch ex As Exception
                    objRetProc.Excecoes.Add(New Tuple(Of String, Exception)(sFileName, New ApplicationException("Converte Arquivos em Lote - Operação Remoção")))
                    objRetProc.Excecoes.Add(New Tuple(Of String, Exception)(sFileName, ex))
                End Try
            Next

            For Each sFileName As String In alTemp
                lArquivosApagar.Remove(sFileName)
            Next
        End If

        Return objRetProc

    End Function

#End Region

#End Region

#Region " Métodos privados "

    ''' <summary>
    ''' Returns True when the file was deleted or did not exist. A delete failure is logged to the
    ''' event log and reported as False instead of thrown, and callers then queue the file in
    ''' lArquivosApagar.
    ''' </summary>
    Private Shared Function RemoveArquivo(ByVal sFileName As String) As Boolean
        Try
            If IO.File.Exists(sFileName) Then
                IO.File.Delete(sFileName)
            End If
            Return True
        Catch ex As Exception
            BOUtil.EventMsg(String.Format("Arquivo '{0}' não pode ser excluído.", sFileName), EventLogEntryType.Error, BOUtil.eEventID.Indefinido)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Verifica se o arquivo existe e possui permissão de escrita. Caso possua, trata como finalizado.
    ''' </summary>
    Private Shared Function ArquivoExisteEEstaFechado(ByVal sFileName As String) As Boolean
        ' Opening in Append mode with ReadWrite access fails while another process still holds the
        ' file, which is read as the recording not being finished. On success the file is closed
        ' at once without writing. A missing file or any open error gives False.
        Try
            If IO.File.Exists(sFileName) Then
                ' FreeFile supplies an unused file number for the FileOpen and FileClose pair.
                Dim intArquivo As Integer = FreeFile()
                FileOpen(intArquivo, sFileName, OpenMode.Append, OpenAccess.ReadWrite)
                FileClose(intArquivo)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits Extensoes on semicolons and, for each part, lists the top-level files matching *.part
    ''' in sPath, dropping names that match either raw filename pattern. Results are appended in
    ''' extension order, not sorted; for example, "wav;mp3" returns all kept WAVs, then all MP3s.
    ''' Errors such as a missing folder propagate.
    ''' </summary>
    Public Shared Function ListaArquivos(ByVal sPath As String, ByVal Extensoes As String) As List(Of String)
        Try

            Dim lstFiles As New List(Of String)

            For Each sExtensao As String In Extensoes.Split(";"c)
                Dim coll As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(sPath, _
                FileIO.SearchOption.SearchTopLevelOnly, _
                String.Format("*.{0}", sExtensao))


                Dim collFiltrada As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = _
                                                                        New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(coll.Where( _
                            Function(arquivo) (Not AudioKhomp.regex.IsMatch(System.IO.Path.GetFileName(arquivo))) _
                            AndAlso (Not AudioKhomp.regexNova.IsMatch(System.IO.Path.GetFileName(arquivo))) _
                            ).ToList())

                lstFiles.AddRange(collFiltrada)
            Next

            Return lstFiles

        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

End Class
