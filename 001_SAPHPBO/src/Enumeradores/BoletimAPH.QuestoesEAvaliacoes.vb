Namespace Enumeradores
Partial Public Class BoletimAPH

    ''' <summary>
    ''' Every member is negative. The numbering skips -15 to -19 and -24, so -14 is followed by -20
    ''' and -23 by -25.
    ''' </summary>
    Public Enum eQuestoesEspeciais
        PAS_PressaoArterialSistolica = -1
        PAD_PressaoArterialDiastolica = -2
        FC_FrequenciaCardiaca = -3
        FR_FrequenciaRespiratoria = -4
        SAT_SaturacaoOximetria = -5
        TAX_TemperaturaAxilar = -6
        HGT_Hemoglicoteste = -7
        Glasgow = -8
        ETR = -9
        ETP_EscoreTraumaPadronizado = -10
        Observacao = -11
        IdentificadorETS = -12
        IdentificadorENF = -13
        BemEstarGeral = -14

        HearScore_Historia = -20
        HearScore_ECG = -21
        HearScore_Idade = -22
        HearScore_Risco = -23
        HearScore_Resultado = -25
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so the enum's default value of 0 matches none of these members.
    ''' </summary>
    Public Enum eGravaBoletimRetorno
        Gravou = 1
        Falha = 2
        Descartado = 3
        ForaIntervalo = 4
        Validado = 5
        Indefinido = 6
        ObrigatoriaSemResposta = 7
        Encerrado = 8
        PADMaiorQuePAS = 9
    End Enum

    Public Enum eAvaliacaoTipo
        ''' <summary>
        ''' Indefinido is 0, the value a new variable of this type holds until it is set.
        ''' </summary>
        Indefinido = 0
        Inicial = 1
        Final = 2
        SinaisVitais = 3
        Identificacao = 4
        Termo = 5
        ReporteEquipe = 6
    End Enum

    ''' <summary>
    ''' Has the same names and values as eAvaliacaoTipo, so converting a value by its number lands
    ''' on the member of the same name.
    ''' </summary>
    Public Enum eAvaliacaoTipoComAviso
        Indefinido = 0
        Inicial = 1
        Final = 2
        SinaisVitais = 3
        Identificacao = 4
        Termo = 5
        ReporteEquipe = 6
    End Enum
End Class
End Namespace
