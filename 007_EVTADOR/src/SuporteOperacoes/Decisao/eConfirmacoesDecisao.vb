Namespace SuporteOperacoes.Decisao

    ''' <summary>
    ''' Mensagens de alerta (validação suave) no registro da decisão
    ''' </summary>
    Public Enum eConfirmacoesDecisao
        ''' <summary>
        ''' A decisão não será seguida de um despacho da missão
        ''' </summary>
        DecisaoSemDespacho = 100

        ''' <summary>
        ''' Informa que foi criado um retorno automático para a equipe que estará 100% disponível após o horário de retorno
        ''' </summary>
        RetornoRealizado

        ''' <summary>
        ''' Informa equipes que poderiam ter sido selecionadas
        ''' </summary>
        EquipesDisponiveis

        ''' <summary>
        ''' Informa que foi cancelado um chamado que tinha equipe associada por um registro de decisão
        ''' </summary>
        CancelamentoDeMissao

        ''' <summary>
        ''' A equipe selecionada para a decisão não possui meios de transporte
        ''' </summary>
        EquipeSelecionadaSemMeios

        ''' <summary>
        ''' A equipe selecionada para a decisão não possui médico
        ''' </summary>
        EquipeSemMedico

        ''' <summary>
        ''' A equipe possui uma cidade vinculta diferente da indicada na decisao
        ''' </summary>
        EquipeMunicipioDiferente

        ''' <summary>
        ''' O hospital está com restrição total ou parcial
        ''' </summary>
        HospitalComRestricao

        ''' <summary>
        ''' O hospital selecionado não atende as linhas de atendimento definidas para o chamado no momento da decisão
        ''' </summary>
        HospitalSemLinhaAtencao

        ''' <summary>
        ''' O hospital não está na mesma cidade indicada na decisão
        ''' </summary>
        HospitalMunicipioDiferente

        ''' <summary>
        ''' A prescrição selecionada não é permitida para o sexo, idade, local ou tipo de missão do chamado
        ''' </summary>
        PrescricaoNaoPermitida

        ''' <summary>
        ''' Não foi disponibilizada nenhuma vaga para o chamado
        ''' </summary>
        VagaZero
    End Enum
End Namespace
