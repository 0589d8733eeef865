Namespace Enumeradores
''' <summary>
''' Every value from 0 through 36 is used once, and Generico is zero and thus the default. Related
''' members sit in runs, such as team variants 9–13, mobile-device variants 14–19 and circle colours
''' 21–29.
''' </summary>
Public Enum eTipoElemento As Integer
    Generico = 0
    Veiculo = 1
    Central = 2
    Hospital24h = 3
    HospitalDiurno = 4
    UnidadeSaude = 5
    Base = 6
    Chamado = 7
    ChamadoTransp = 8
    EquipeFA = 9
    EquipeMissao = 10
    EquipeLivre = 11
    EquipeSelecionadaMR = 12
    EquipeComunicar = 13
    DispositivoMovel = 14
    DispositivoMovelFA = 15
    DispositivoMovelMissao = 16
    DispositivoMovelLivre = 17
    DispositivoMovelComunicar = 18
    DispositivoMovelSelecionadaMR = 19
    Referencia = 20
    CirculoAmarelo = 21
    CirculoAzul = 22
    CirculoBranco = 23
    CirculoCinza = 24
    CirculoLaranja = 25
    CirculoMarrom = 26
    CirculoPreto = 27
    CirculoRoxo = 28
    CirculoVerde = 29
    TrajetoAmbulancia = 30
    Rota = 31
    Poligono = 32
    Nodo = 33
    AreaCirculo = 34
    Origem=35
    Destino = 36
End Enum
End Namespace
