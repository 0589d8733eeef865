''' <summary>
''' Classe responsavel por reter informações relativas a arquivos de gravacao
''' </summary>
''' <remarks>Note que o codigo referente ao "Property NovoCanal" eh específico e não salta aos olhos para outro cliente</remarks>
Public Class ArquivoGravacao
    Implements IComparable


    ''' <summary>
    ''' Estrutura de parametros de filtragem para o metodo "PesquisarGravacoesE1"
    ''' </summary>
    Structure FiltroArquivoGravacao
        Dim PrvCnn As String
        Dim Placa As String
        Dim Canal As String
        Dim HorarioInicio As Date?
        Dim HorarioInicioI As Date?
        Dim HorarioInicioF As Date?
        Dim HorarioFim As Date?
        Dim HorarioFimI As Date?
        Dim HorarioFimF As Date?
        Dim Origem As String
        Dim Destino As String
        Dim Ext As List(Of String)
    End Structure

    Public Shared Property SearchPath As Object
        Get
            Return _SearchPath
        End Get
        Set(value As Object)
            _SearchPath = value
        End Set
    End Property
    Private Shared _SearchPath As String = String.Empty

    ''' <summary>
    ''' Intervalo da pesquisa (+-) em minutos
    ''' </summary>
    Public Shared Property IntervaloPesquisa As Integer = 5

    Public Shared ReadOnly Property TelefoniaProvedor As Int32
        Get
            Return If(BOParametro.CacheValorInt(eParametros.TelefoniaProvedor, Nothing), 0)
        End Get
    End Property

    ''' <summary>
    ''' Pesquisa Gravações de ligações no Gerciador E1
    ''' </summary>
    ''' <remarks>
    ''' O sistema Gerenciador e1 as vezes não registra corretamente o horário de início/fim das ligações.
    ''' As vezes as ligações aparecem com um valor próximo a data 1 de Janeiro de 1980 e é pra contornar esse problema,
    ''' que o algoritmo de pesquisa de gravações usa critérios mais folgados e uma lógica mais elaborada
    ''' </remarks>
    Public Shared Function PesquisarGravacoesE1(ByVal CodLigacao As Integer, Optional ByVal Base As eDatabases = eDatabases.Producao) As ArquivoGravacao()
        Dim Ligacao As New BOLigacao With {
            .CurrentDB = Base
        }
        If Ligacao.Carrega(CodLigacao, Nothing) Then
            Return PesquisarGravacoesE1(Ligacao)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Pesquisa Gravações de ligações no Gerciador E1
    ''' </summary>
    ''' <remarks>
    ''' NÃO FUNCIONA CORRETAMENTE (confira comentário na sobrecarga "PesquisarGravacoesE1(ByVal CodLigacao As Integer, Optional ByVal Base As eDatabases = eDatabases.Producao)"
    ''' </remarks>
    Public Shared Function PesquisarGravacoesE1(ByVal oLigacao As BOLigacao) As ArquivoGravacao()

        Dim Filtro As New FiltroArquivoGravacao
        Dim Telefone As String
        Dim Resultado As ArrayList = New ArrayList

        Try
            If (Not oLigacao.PrvCnn Is Nothing) AndAlso (Not String.IsNullOrEmpty(oLigacao.PrvCnn)) Then
                Filtro.PrvCnn = oLigacao.PrvCnn
            End If

            If oLigacao.HoraInicio.HasValue Then
                Filtro.HorarioInicioI = oLigacao.HoraInicio.Value.AddMinutes(-IntervaloPesquisa)
            End If

            If oLigacao.CodChamado.HasValue Then
                If oLigacao.Chamado.HoraFim.HasValue Then
                    Filtro.HorarioInicioF = oLigacao.Chamado.HoraFim.Value.AddMinutes(IntervaloPesquisa)
                Else
                    Filtro.HorarioInicioF = BOMisc.DataHoraAtual(Nothing, Nothing)
                End If
            Else
                If oLigacao.HoraFim.HasValue Then
                    Filtro.HorarioInicioF = oLigacao.HoraFim.Value.AddMinutes(IntervaloPesquisa)
                Else
                    Filtro.HorarioInicioF = BOMisc.DataHoraAtual(Nothing, Nothing)
                End If
            End If

            ' Usamos apenas os ultimos digitos do telefone para pesquisar as gravações
            Dim TelLen As Integer = oLigacao.Telefone.Length
            If TelLen > 8 Then
                Telefone = oLigacao.Telefone.Substring(TelLen - 8, TelLen - (TelLen - 8))
            Else
                Telefone = oLigacao.Telefone
            End If

            If oLigacao.Sentido.HasValue Then
                If oLigacao.Sentido.Value = 1 Then
                    Filtro.Origem = Telefone
                Else
                    Filtro.Destino = Telefone
                End If
            Else
                Filtro.Destino = Telefone
            End If

            If Filtro.Ext Is Nothing Then
                Filtro.Ext = New List(Of String) From {".mp3", ".TRUEAudio"}
            End If

            Return PesquisarGravacoesE1(Filtro)

        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Shared Function PesquisarGravacoesE1(ByVal Filtro As FiltroArquivoGravacao) As ArquivoGravacao()

        Dim DirPorAno, DirPorMes, DirPorDia As String
        Dim arquivos() As String
        Dim arquivo As ArquivoGravacao
        Dim ArquivoStr As String
        Dim Resultado As ArrayList = New ArrayList

        Try
            If SearchPath = String.Empty Then
                Throw New ApplicationException(ML.Valor("MDI.msg.009"))
            End If

            If Not IO.Directory.Exists(CStr(SearchPath)) Then
                Throw New ApplicationException(ML.Valor("MDI.msg.010"))
            End If

            Dim DiaCorrente As Date
            DiaCorrente = Filtro.HorarioInicioI.Value.Date
            While DiaCorrente.Date <= Filtro.HorarioInicioF.Value.Date

                ' Arquivos gravados no E1, pesquisamos nas sub-pastas por:
                DirPorDia = IO.Path.Combine(CStr(SearchPath), String.Format("{0}\{1}\{2}", DiaCorrente.Date.Year.ToString, DiaCorrente.Date.Month.ToString.PadLeft(2, "0"), DiaCorrente.Date.Day.ToString.PadLeft(2, "0")))

                If IO.Directory.Exists(DirPorDia) Then
                    ' Pesquisamos pelos arquivos gravados no dia
                    arquivos = IO.Directory.GetFiles(DirPorDia, "*.*")
                    For Each ArquivoStr In arquivos
                        Try
                            arquivo = New ArquivoGravacao(ArquivoStr)
                            ' Acrescentamos arquivos que interessa ao resultado da pesquisa
                            If arquivo.Filtra(Filtro) Then Resultado.Add(arquivo)
                        Catch ex As Exception
                            ' Arquivos com formatos diferentes dos NOSSOS PADRÕES dão NUllReference "arquivo" daqui
                            ' Não deveriam, mas, infelizmente, acontece e de forma comum o suficiente para mencionar-se aqui
                            ' Para fins de investigação, PODE-SE ABRIR ESSES ERRORS usando-se como PRETEXTO o "catch (ex as Exception)"
                        End Try
                    Next
                End If

                DiaCorrente = DiaCorrente.AddDays(1)

            End While

            Return CType(Resultado.ToArray(GetType(ArquivoGravacao)), ArquivoGravacao())

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Retorna o nome do arquivo
    ''' </summary>
    Public Property NomeArquivo() As String
        Get
            Return _NomeArquivo
        End Get
        Set(ByVal Value As String)
            _NomeArquivo = Value
        End Set
    End Property
    Protected _NomeArquivo As String

    ''' <summary>
    ''' Retorna/Define a placa gravada no arquivo de gravação
    ''' </summary>
    Public Property Placa() As String
        Get
            Return _Placa
        End Get
        Set(ByVal Value As String)
            _Placa = Value
        End Set
    End Property
    Protected _Placa As String

    ''' <summary>
    ''' Retorna/Define o nome de canal dentro da placa
    ''' </summary>
    Public Property Canal() As String
        Get
            Return _Canal
        End Get
        Set(ByVal Value As String)
            _Canal = Value
        End Set
    End Property
    Protected _Canal As String

    ''' <summary>
    ''' DEVOLVE se o VB deve usar os novos canais de gravação
    ''' </summary>
    Public ReadOnly Property NovoCanal() As Boolean
        Get
            Return IIf(_Canal IsNot Nothing AndAlso _Canal.Length > 10, True, False)
        End Get
    End Property

    ''' <summary>
    ''' Retorna/Define o horário de início da gravação
    ''' </summary>
    Public Property HorarioInicio() As Date?
        Get
            Return _HorarioInicio
        End Get
        Set(ByVal Value As Date?)
            _HorarioInicio = Value
        End Set
    End Property
    Protected _HorarioInicio As Date?

    ''' <summary>
    ''' Retorna/Define o horário de fim da gravação
    ''' </summary>
    Public Property HorarioFim() As Date?
        Get
            Return _HorarioFim
        End Get
        Set(ByVal Value As Date?)
            _HorarioFim = Value
        End Set
    End Property
    Protected _HorarioFim As Date?

    ''' <summary>
    ''' Número do telefone de origem da ligação
    ''' </summary>
    Public Property Origem As String
        Get
            Return _Origem
        End Get
        Set(value As String)
            _Origem = value
        End Set
    End Property
    Protected _Origem As String

    ''' <summary>
    ''' Número do telefone de destino da ligação
    ''' </summary>
    Public Property Destino As String
        Get
            Return _Destino
        End Get
        Set(value As String)
            _Destino = value
        End Set
    End Property
    Protected _Destino As String

    ''' <summary>
    ''' Retorna/Define a extenção do arquivo, se .mp3 por exemplo
    ''' </summary>
    Public Property Ext As String
        Get
            Return _Ext
        End Get
        Set(ByVal Value As String)
            _Ext = Value
        End Set
    End Property
    Protected _Ext As String


    ''' <summary>
    ''' Duracao da gravacao, diferenca entre "HorarioInicio" e "HorarioFim"
    ''' </summary>
    Public Property Duracao() As TimeSpan?
        Get
            Return _Duracao
        End Get
        Set(ByVal Value As TimeSpan?)
            _Duracao = Value
        End Set
    End Property
    Private _Duracao As TimeSpan?

    ''' <summary>
    ''' Constroi o objeto ArquivoGravacao a partir do caminho completo de um arquivo
    ''' </summary>
    ''' <param name="PathArquivo">Caminho completo do arquivo</param>
    Public Sub New(ByVal PathArquivo As String)

        Dim RegExGrabBoard As New System.Text.RegularExpressions.Regex("Placa=(?<Placa>([^/]*?))[_.-]", System.Text.RegularExpressions.RegexOptions.IgnoreCase) ' Select everything UP TO '_', '.' or '-'
        Dim Substituido As String
        Dim m As System.Text.RegularExpressions.Match

        '' Procura nome da placa
        m = RegExGrabBoard.Match(PathArquivo)
        If m.Success Then
            Substituido = m.Result("${Placa}")
            If BOMisc.SomenteDigitos(Substituido) = Substituido Then
                Me.Placa = Substituido
            Else
                Throw New ApplicationException(String.Format("Formato de arquivo de áudio fora dos padrões! {0}", PathArquivo))
            End If
        End If

        Dim RegExGrabChannel As New System.Text.RegularExpressions.Regex("Canal?=(?<Canal>([^/]*?))[_.-]", System.Text.RegularExpressions.RegexOptions.IgnoreCase)  ' Select everything UP TO '_', '.' or '-'
        m = RegExGrabChannel.Match(PathArquivo)
        If m.Success Then
            Substituido = m.Result("${Canal}")
            If BOMisc.SomenteDigitos(Substituido) = Substituido Then
                Me.Canal = Substituido
            Else
                Throw New ApplicationException(String.Format("Formato de arquivo de áudio fora dos padrões! {0}", PathArquivo))
            End If
        End If

        Dim RegExOrigem As New System.Text.RegularExpressions.Regex("Origem=(?<Origem>([^/]*?))[_.]", System.Text.RegularExpressions.RegexOptions.IgnoreCase)    ' Select everything UP TO '_' or '.'
        m = RegExOrigem.Match(PathArquivo)
        If m.Success Then
            Me.Origem = m.Result("${Origem}")
        End If
        Dim RegExDestino As New System.Text.RegularExpressions.Regex("Destino=(?<Destino>([^/]*?))[_.]", System.Text.RegularExpressions.RegexOptions.IgnoreCase)  ' Select everything UP TO '_' or '.'
        m = RegExDestino.Match(PathArquivo)
        If m.Success Then
            Me.Destino = m.Result("${Destino}")
        End If

        '' Procura data de inicio da chamada
        Dim RegExStartTime As New System.Text.RegularExpressions.Regex("Inicio=(?<Inicio>([^/]*?))[_.]", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        m = RegExStartTime.Match(PathArquivo)
        If m.Success Then
            Dim d As Date
            If Date.TryParseExact(m.Result("${Inicio}"), cFormatoData2, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, d) Then
                HorarioInicio = d
            Else
                Throw New ApplicationException(String.Format("Formato de arquivo de áudio fora dos padrões! {0}", PathArquivo))
            End If
        End If

        '' Procura data de fim da chamada
        Dim RegExEndTime As New System.Text.RegularExpressions.Regex("Fim=(?<Fim>([^/]*?))[_.]", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        m = RegExEndTime.Match(PathArquivo)
        If m.Success Then
            Dim d As Date
            If Date.TryParseExact(m.Result("${Fim}"), cFormatoData2, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, d) Then
                HorarioFim = d
            Else
                Throw New ApplicationException(String.Format("Formato de arquivo de áudio fora dos padrões! {0}", PathArquivo))
            End If
        End If


        ' Nome do arquivo gravado pelo E1 possuem a data de gravação como sendo [2008-03-18-09-02-12].mp3
        ' Como serão separados diretórios por dia no servidor e o nome do arquivo não possui esses dados?
        If (HorarioInicio.HasValue = False) And (HorarioFim.HasValue = False) Then
            Dim sSegment As String
            Dim d As Date
            Dim start As Integer
            start = PathArquivo.LastIndexOf("\")
            start = PathArquivo.IndexOf("-", start) + 1 ' Como indexof retorna -1, +1 -> 0
            If (start > 0) AndAlso (PathArquivo.IndexOf(".", start) > 0) Then

                sSegment = PathArquivo.Substring(start, PathArquivo.IndexOf(".", start) - start)
                If Date.TryParseExact(sSegment, cFormatoData1, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, d) Then
                    HorarioInicio = d
                Else
                    Throw New ApplicationException(String.Format("Formato de arquivo de áudio fora dos padrões! {0}'{1}'", PathArquivo, sSegment))
                End If
            End If
        End If

        If HorarioInicio.HasValue = False And HorarioFim.HasValue = False Then
            Throw New ApplicationException(String.Format("Formato de arquivo de áudio fora dos padrões! {0}", PathArquivo))
        End If

        Me.NomeArquivo = PathArquivo
        Me.Ext = System.IO.Path.GetExtension(PathArquivo)

        Try
            If HorarioInicio.HasValue Then
                If HorarioFim.HasValue Then
                    Duracao = HorarioFim.Value.Subtract(HorarioInicio.Value)
                End If
            End If
        Catch ex As Exception
            ' Essas exceções devem ser "não tratadas (unhandled),
            ' Seja para evitar o seu uso indevido 
            ' Seja para evitar que mascaramos um problema que não devia estar sendo masacarado 
        End Try

    End Sub

    ''' <summary>
    ''' Responsável por determinar se o arquivo foge a uma descrição
    ''' </summary>
    Public Function Filtra(ByVal Filtro As FiltroArquivoGravacao) As Boolean

        If TelefoniaProvedor = 14 Then  ' Esse pode ser interessante pra mais de 1 Fornecedor
            If Not String.IsNullOrWhiteSpace(Filtro.PrvCnn) Then  ' Se foi especificado o canal físico
                Dim PrvCnn = $"{Placa}{Canal}"
                If Not String.IsNullOrWhiteSpace(Canal) AndAlso Not String.IsNullOrWhiteSpace(Placa) _
                AndAlso String.Equals(PrvCnn, Filtro.PrvCnn, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            End If
        End If

        '' Verifica extenção do arquivo
        If Not Filtro.Ext Is Nothing AndAlso Filtro.Ext.Any Then
            If String.IsNullOrEmpty(Ext) Then
                Return False
            End If
            If Not Filtro.Ext.Any(Function(x) Ext.Contains(x)) Then
                Return False
            End If
        End If

        '' Verifica se canal do filtro é igual a especificada no filtro.
        If Not String.IsNullOrWhiteSpace(Filtro.Canal) Then
            If (String.IsNullOrWhiteSpace(Canal)) OrElse (Canal <> Filtro.Canal) Then
                Return False
            End If
        End If

        '' Verifica se placa do filtro é igual a especificada no filtro.
        If Not String.IsNullOrWhiteSpace(Filtro.Placa) Then
            If (String.IsNullOrWhiteSpace(Placa)) OrElse (Placa <> Filtro.Placa) Then
                Return False
            End If
        End If

        ' Verifica se o nome da placa segue o novo padrão (típico de setup NOVOS)
        If NovoCanal AndAlso Not String.IsNullOrWhiteSpace(Filtro.PrvCnn) Then
            If Canal.Equals(Filtro.PrvCnn) Then
                'Canal confere
                Return True
            Else
                Return False
            End If
        End If

        If Not String.IsNullOrEmpty(Filtro.Origem) Then
            If String.IsNullOrEmpty(Origem) Then Return False

            If Not Origem.EndsWith(Filtro.Origem) Then
                If Not (Origem.Contains("sip") AndAlso Origem.Contains(Filtro.Origem)) Then Return False
            End If
        End If

        If Not String.IsNullOrEmpty(Filtro.Destino) Then
            If String.IsNullOrEmpty(Destino) Then Return False

            If Not Destino.EndsWith(Filtro.Destino) Then
                If Not (Destino.Contains("sip") AndAlso Destino.Contains(Filtro.Destino)) Then Return False
            End If
        End If

        '' Verifica se gravação começou no horário especifico
        If Filtro.HorarioInicio.HasValue Then
            If (HorarioInicio.HasValue = False) OrElse (Date.Compare(HorarioInicio.Value, Filtro.HorarioInicio.Value) <> 0) Then
                Return False
            End If
        End If

        '' Verifica se inicio da gravacao é posterior a determinado periodo
        If Filtro.HorarioInicioI.HasValue Then
            If (HorarioInicio.HasValue = False) OrElse (Date.Compare(HorarioInicio.Value, Filtro.HorarioInicioI.Value) < 0) Then
                Return False
            End If
        End If

        '' Verifica se gravação começo anterior a determinado horario
        If Filtro.HorarioInicioF.HasValue Then
            If (HorarioInicio.HasValue = False) OrElse (Date.Compare(HorarioInicio.Value, Filtro.HorarioInicioF.Value) > 0) Then
                Return False
            End If
        End If

        '' Verifica se termino da gravacao foi no horario especificado
        If Filtro.HorarioFim.HasValue Then
            If (HorarioFim.HasValue = False) OrElse (Date.Compare(HorarioFim.Value, Filtro.HorarioFim.Value) <> 0) Then
                Return False
            End If
        End If

        '' Verifica se termino da gravacao é posterior a determinado periodo
        If Filtro.HorarioFimI.HasValue Then
            If (HorarioFim.HasValue = False) OrElse (Date.Compare(HorarioFim.Value, Filtro.HorarioFimI.Value) < 0) Then
                Return False
            End If
        End If

        '' Verifica se termino da gravacao foi anterior a determinado periodo
        If Filtro.HorarioFimF.HasValue Then
            If (HorarioFim.HasValue = False) OrElse (Date.Compare(HorarioFim.Value, Filtro.HorarioFimF.Value) > 0) Then
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' FORMATOS USADOS NO DEVIDO LUGAR
    ''' </summary>
    Private Const cFormatoData1 = "yyyy-MM-dd-HH-mm-ss"
    ''' <summary>
    ''' FORMATOS USADOS NO DEVIDO LUGAR
    ''' </summary>
    Private Const cFormatoData2 = "yyyy-MM-dd;HH-mm-ss"

    ''' <summary>
    ''' Exibe as propriedades do arquivo de gravacao.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim m As New System.Text.StringBuilder
        m.Append("Placa = ") : If Not String.IsNullOrWhiteSpace(Me.Placa) Then m.Append(Me.Placa)
        m.Append(vbNewLine)
        m.Append("Canal = ") : If Not String.IsNullOrWhiteSpace(Me.Canal) Then m.Append(Me.Canal)
        m.Append(vbNewLine)
        m.Append("Origem = ") : If Not String.IsNullOrEmpty(Me.Origem) Then m.Append(Me.Origem)
        m.Append(vbNewLine)
        m.Append("Destino = ") : If Not String.IsNullOrEmpty(Me.Destino) Then m.Append(Me.Destino)
        m.Append(vbNewLine)
        m.Append("Início = ") : If Me.HorarioInicio.HasValue Then m.Append(Me.HorarioInicio.Value.ToString(cFormatoData2))
        m.Append(vbNewLine)
        m.Append("Fim = ") : If Me.HorarioFim.HasValue Then m.Append(Me.HorarioFim.Value.ToString(cFormatoData2))
        m.Append(vbNewLine)
        Return m.ToString
    End Function

    ''' <summary>
    ''' Metodo para ordenação de gravacoes
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim A As ArquivoGravacao = obj
        If Me.HorarioInicio.HasValue Then
            If A.HorarioInicio.HasValue Then
                If Me.HorarioInicio > A.HorarioInicio Then
                    Return 1
                ElseIf Me.HorarioInicio < A.HorarioInicio Then
                    Return -1
                Else
                    Return 0
                End If
            End If
        End If

        If Me.HorarioInicio.HasValue Then
            Return 1
        ElseIf A.HorarioInicio.HasValue Then
            Return -1
        Else
            Return 0
        End If

    End Function

End Class
