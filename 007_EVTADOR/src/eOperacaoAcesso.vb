''' <summary>
''' Numbers 24 access-operation kinds from 1 to 24 without gaps, leaving 0 unnamed. Because each
''' value is explicit, a new member needs an unused number such as 25 so that the existing codes
''' stay unchanged.
''' </summary>
Public Enum eOperacaoAcesso
    Login = 1
    Logoff = 2
    Impressao = 3
    SalvarAudio = 4
    AlteracaoSenha = 5
    ErroGravacao = 6
    HospitalSelecionadoComRestricao = 7
    HospitalSelecionadoForaEspecialidade = 8
    NecessariaSemMeiosComEquipeDisponivel = 9
    ColocarNoGrupo = 10
    RetirarDoGrupo = 11
    InerciaAbertura = 12
    ChamadoVisualizacao = 13
    RamalEntrouEmFalha = 14
    EnviouEquipeMedicalizadaSemMedico = 15
    LigacaoNaoClassificadaPorInercia = 16
    ValoresFaturamentoAlterados = 17
    OuvirAudio = 18
    OuvirVideo = 19
    SalvarVideo = 20
    ConfirmaEnvioEquipe = 21
    ConfirmaDestinoRemocao = 22
    DecisaoHospitalDiferenteMunicipio = 23
    DecisaoEquipeDiferenteMunicipio = 24
End Enum
