Imports System.CodeDom.Compiler
Imports System.Xml.Serialization

''' <summary>
''' XmlSerializer reads and writes each member's XmlEnum text, so Item1 round-trips as "1". The
''' member's numeric value is its position instead, so Item1 is 0 and Item5 is 4. Neither CInt nor
''' ToString yields the code, since ToString returns the name "Item1".
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_atendimentoOdonto
    ''' <summary>
    ''' A field of this type that is never assigned holds 0, which is Item1, so it reads as code "1"
    ''' and not as an empty or missing value.
    ''' </summary>
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
    <XmlEnum("4")>
    Item4
    <XmlEnum("5")>
    Item5
End Enum

''' <summary>
''' Only the code that the export writes, 0000.00 (not informed); the schema's other CBO-S
''' codes are left out, since nothing sets them.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_CBOS
    ''' <summary>
    ''' With a single member, any field of this type, even one never assigned, holds Item000000 and
    ''' is written as "0000.00". Reading any other code raises InvalidOperationException, and so
    ''' does writing a number cast in from outside the list.
    ''' </summary>
    <XmlEnum("0000.00")>
    Item000000
End Enum

''' <summary>
''' There is no XmlEnum here, so each letter is written as its own name. H is 0 and R is 4, and an
''' unassigned field holds H.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_condicaoClinica
    H
    E
    A
    C
    R
End Enum

''' <summary>
''' Names are written as declared. CRFA comes after OUT, so inserting a member before OUT would
''' shift CRFA's numeric value from 9 but leave its XML text unchanged.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_conselhoProfissional
    CRAS
    COREN
    CRF
    CREFITO
    CRM
    CRN
    CRO
    CRP
    OUT
    CRFA
End Enum

''' <summary>
''' This enum has sixty members, valued by position from Item11 as 0. Item19 is 8 and Item21 is 9,
''' so the gap in codes leaves no gap in values, and Item89, the last, is 59.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_dente
    <XmlEnum("11")>
    Item11
    <XmlEnum("12")>
    Item12
    <XmlEnum("13")>
    Item13
    <XmlEnum("14")>
    Item14
    <XmlEnum("15")>
    Item15
    <XmlEnum("16")>
    Item16
    <XmlEnum("17")>
    Item17
    <XmlEnum("18")>
    Item18
    <XmlEnum("19")>
    Item19
    <XmlEnum("21")>
    Item21
    <XmlEnum("22")>
    Item22
    <XmlEnum("23")>
    Item23
    <XmlEnum("24")>
    Item24
    <XmlEnum("25")>
    Item25
    <XmlEnum("26")>
    Item26
    <XmlEnum("27")>
    Item27
    <XmlEnum("28")>
    Item28
    <XmlEnum("29")>
    Item29
    <XmlEnum("31")>
    Item31
    <XmlEnum("32")>
    Item32
    <XmlEnum("33")>
    Item33
    <XmlEnum("34")>
    Item34
    <XmlEnum("35")>
    Item35
    <XmlEnum("36")>
    Item36
    <XmlEnum("37")>
    Item37
    <XmlEnum("38")>
    Item38
    <XmlEnum("39")>
    Item39
    <XmlEnum("41")>
    Item41
    <XmlEnum("42")>
    Item42
    <XmlEnum("43")>
    Item43
    <XmlEnum("44")>
    Item44
    <XmlEnum("45")>
    Item45
    <XmlEnum("46")>
    Item46
    <XmlEnum("47")>
    Item47
    <XmlEnum("48")>
    Item48
    <XmlEnum("49")>
    Item49
    <XmlEnum("51")>
    Item51
    <XmlEnum("52")>
    Item52
    <XmlEnum("53")>
    Item53
    <XmlEnum("54")>
    Item54
    <XmlEnum("55")>
    Item55
    ''' <summary>
    ''' The codes skip from 55 to 59, but the values do not: Item55 is 40 and Item59 is 41. A code
    ''' such as "56" has no member and fails to deserialize.
    ''' </summary>
    <XmlEnum("59")>
    Item59
    <XmlEnum("61")>
    Item61
    <XmlEnum("62")>
    Item62
    <XmlEnum("63")>
    Item63
    <XmlEnum("64")>
    Item64
    <XmlEnum("65")>
    Item65
    <XmlEnum("69")>
    Item69
    <XmlEnum("71")>
    Item71
    <XmlEnum("72")>
    Item72
    <XmlEnum("73")>
    Item73
    <XmlEnum("74")>
    Item74
    <XmlEnum("75")>
    Item75
    <XmlEnum("79")>
    Item79
    <XmlEnum("81")>
    Item81
    <XmlEnum("82")>
    Item82
    <XmlEnum("83")>
    Item83
    <XmlEnum("84")>
    Item84
    <XmlEnum("85")>
    Item85
    <XmlEnum("89")>
    Item89
End Enum

''' <summary>
''' Both letters are written as their names. E is 0 and is the value of any unassigned field, and U
''' is 1.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_eletivaEmergencia
    E
    U
End Enum

''' <summary>
''' Each value is one less than its code: Item1 is 0 and Item3 is 2. Arithmetic on the code must
''' therefore go through a mapping, not a cast.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_formaPagamento
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
End Enum

''' <summary>
''' Here the code equals the numeric value, so Item2 is 2 and is written as "2". This match comes
''' only from declaration order, and XmlSerializer still writes the XmlEnum text, not the number.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_indicadorAcidente
    <XmlEnum("0")>
    Item0
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
End Enum

''' <summary>
''' The codes are not contiguous. Item28 is 15, Item31 follows it as 16, and Item51, the last of
''' twenty-one members, is 20. A code such as "29" has no member.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_motivoSaida
    <XmlEnum("11")>
    Item11
    <XmlEnum("12")>
    Item12
    <XmlEnum("13")>
    Item13
    <XmlEnum("14")>
    Item14
    <XmlEnum("15")>
    Item15
    <XmlEnum("16")>
    Item16
    <XmlEnum("17")>
    Item17
    <XmlEnum("18")>
    Item18
    <XmlEnum("21")>
    Item21
    <XmlEnum("22")>
    Item22
    <XmlEnum("23")>
    Item23
    <XmlEnum("24")>
    Item24
    <XmlEnum("25")>
    Item25
    <XmlEnum("26")>
    Item26
    <XmlEnum("27")>
    Item27
    <XmlEnum("28")>
    Item28
    <XmlEnum("31")>
    Item31
    <XmlEnum("41")>
    Item41
    <XmlEnum("42")>
    Item42
    <XmlEnum("43")>
    Item43
    <XmlEnum("51")>
    Item51
End Enum

''' <summary>
''' Three codes map to 0, 1 and 2, so Item2, written "2", is held as 1.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_obitoMulher
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
End Enum

''' <summary>
''' The six codes are valued 0 to 5, so Item6 serializes as "6" but compares equal to 5.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_outrasDespesas
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
    <XmlEnum("4")>
    Item4
    <XmlEnum("5")>
    Item5
    <XmlEnum("6")>
    Item6
End Enum

''' <summary>
''' Codes keep their leading zero, so Item05 is written as "05", never "5". Because Item00 is
''' declared first, each value equals its code's number, up to Item13 as 13.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_posicaoProfissao
    <XmlEnum("00")>
    Item00
    <XmlEnum("01")>
    Item01
    <XmlEnum("02")>
    Item02
    <XmlEnum("03")>
    Item03
    <XmlEnum("04")>
    Item04
    <XmlEnum("05")>
    Item05
    <XmlEnum("06")>
    Item06
    <XmlEnum("07")>
    Item07
    <XmlEnum("08")>
    Item08
    <XmlEnum("09")>
    Item09
    <XmlEnum("10")>
    Item10
    <XmlEnum("11")>
    Item11
    <XmlEnum("12")>
    Item12
    <XmlEnum("13")>
    Item13
End Enum

''' <summary>
''' Item1 is 0, so an unassigned field of this type writes "1".
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_regimeInternacao
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
End Enum

''' <summary>
''' The codes 1 to 3 are held as 0 to 2, and any other code in the XML raises
''' InvalidOperationException on reading.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_statusCancelamento
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
End Enum

''' <summary>
''' P is 0 and B is 1, and both are written as their names.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_statusComunicacaoBeneficiario
    P
    B
End Enum

''' <summary>
''' There are seven codes with values 0 to 6, so Item7 is written as "7" but held as 6.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_statusProtocolo
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
    <XmlEnum("4")>
    Item4
    <XmlEnum("5")>
    Item5
    <XmlEnum("6")>
    Item6
    <XmlEnum("7")>
    Item7
End Enum

''' <summary>
''' Item2 is held as 1. Comparing a value of this type with an integer therefore tests the position,
''' not the code.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_statusSolicitacao
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
End Enum

''' <summary>
''' Item00 is declared last, so the default 0 is Item05. An unassigned field writes "05", not "00".
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tabela
    <XmlEnum("05")>
    Item05
    <XmlEnum("12")>
    Item12
    <XmlEnum("13")>
    Item13
    <XmlEnum("14")>
    Item14
    <XmlEnum("15")>
    Item15
    <XmlEnum("16")>
    Item16
    <XmlEnum("17")>
    Item17
    <XmlEnum("18")>
    Item18
    <XmlEnum("19")>
    Item19
    <XmlEnum("20")>
    Item20
    <XmlEnum("21")>
    Item21
    <XmlEnum("89")>
    Item89
    <XmlEnum("90")>
    Item90
    <XmlEnum("95")>
    Item95
    <XmlEnum("96")>
    Item96
    <XmlEnum("97")>
    Item97
    <XmlEnum("98")>
    Item98
    <XmlEnum("99")>
    Item99
    ''' <summary>
    ''' As the nineteenth member, Item00 has the value 18, so ordering members by value puts "00"
    ''' after "99".
    ''' </summary>
    <XmlEnum("00")>
    Item00
End Enum

''' <summary>
''' V is 0 and C is 1, written as the letters themselves.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tecnicaUtilizada
    V
    C
End Enum

''' <summary>
''' There are thirty members. Item1 to Item8 take the values 0 to 7, and the later codes continue
''' the count without gaps.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoAcomodacao
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
    <XmlEnum("4")>
    Item4
    <XmlEnum("5")>
    Item5
    <XmlEnum("6")>
    Item6
    <XmlEnum("7")>
    Item7
    <XmlEnum("8")>
    Item8
    ''' <summary>
    ''' Item11 follows Item8, so its value is 8. Item15 is 12, Item21 is 13, and Item61, the last,
    ''' is 29.
    ''' </summary>
    <XmlEnum("11")>
    Item11
    <XmlEnum("12")>
    Item12
    <XmlEnum("13")>
    Item13
    <XmlEnum("14")>
    Item14
    <XmlEnum("15")>
    Item15
    <XmlEnum("21")>
    Item21
    <XmlEnum("22")>
    Item22
    <XmlEnum("23")>
    Item23
    <XmlEnum("31")>
    Item31
    <XmlEnum("32")>
    Item32
    <XmlEnum("33")>
    Item33
    <XmlEnum("34")>
    Item34
    <XmlEnum("35")>
    Item35
    <XmlEnum("41")>
    Item41
    <XmlEnum("42")>
    Item42
    <XmlEnum("43")>
    Item43
    <XmlEnum("51")>
    Item51
    <XmlEnum("52")>
    Item52
    <XmlEnum("53")>
    Item53
    <XmlEnum("54")>
    Item54
    <XmlEnum("55")>
    Item55
    <XmlEnum("61")>
    Item61
End Enum

''' <summary>
''' The two-digit codes keep their leading zero. Item01 is 0 and Item10 is 9.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoAtendimento
    <XmlEnum("01")>
    Item01
    <XmlEnum("02")>
    Item02
    <XmlEnum("03")>
    Item03
    <XmlEnum("04")>
    Item04
    <XmlEnum("05")>
    Item05
    <XmlEnum("06")>
    Item06
    <XmlEnum("07")>
    Item07
    <XmlEnum("08")>
    Item08
    <XmlEnum("09")>
    Item09
    <XmlEnum("10")>
    Item10
End Enum

''' <summary>
''' Item1 is 0, so an unassigned field writes code "1".
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoConsulta
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
End Enum

''' <summary>
''' The codes 1 to 3 are held as 0 to 2.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoDemonstrativo
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
End Enum

''' <summary>
''' A is 0 and C is 1, written by name.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoDoenca
    A
    C
End Enum

<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoEvento
    I
    A
End Enum

''' <summary>
''' T is 0 and P is 1, written by name.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoFaturamento
    T
    P
End Enum

''' <summary>
''' XmlSerializer writes the XmlEnum text, not the member name, so Item1 appears as "1" in the
''' TISS XML.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoGuia
    ''' <summary>
    ''' Numeric values follow declaration order rather than the code: Item1 is 0, Item2 is 1 and
    ''' Item3 is 2.
    ''' </summary>
    <XmlEnum("1")>
    Item1
    ''' <summary>
    ''' A number cast to this type beyond 2, such as 3, matches no member, and XmlSerializer refuses
    ''' to write it.
    ''' </summary>
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
End Enum

''' <summary>
''' The same mapping applies here: Item5 serializes as "5", but its numeric value is 4.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoInternacao
    ''' <summary>
    ''' [Enum].Parse treats a digit string as the numeric value, so parsing "1" gives Item2, not
    ''' Item1. Only XmlSerializer maps the text "1" to Item1.
    ''' </summary>
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
    <XmlEnum("4")>
    Item4
    <XmlEnum("5")>
    Item5
End Enum

''' <summary>
''' Codes keep their leading zeros, so Item001 serializes as "001" and never as "1" or
''' "Item001".
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoLogradouro
    ''' <summary>
    ''' Numeric values are positional, not the code: Item001 is 0, Item002 is 1 and Item004 is
    ''' 2. Never cast a code number to this type. XmlSerializer rejects any code not listed,
    ''' such as "003", with an InvalidOperationException.
    ''' </summary>
    <XmlEnum("001")>
    Item001
    <XmlEnum("002")>
    Item002
    <XmlEnum("004")>
    Item004
    <XmlEnum("005")>
    Item005
    <XmlEnum("007")>
    Item007
    <XmlEnum("008")>
    Item008
    <XmlEnum("009")>
    Item009
    <XmlEnum("010")>
    Item010
    <XmlEnum("011")>
    Item011
    <XmlEnum("012")>
    Item012
    <XmlEnum("013")>
    Item013
    <XmlEnum("014")>
    Item014
    <XmlEnum("015")>
    Item015
    <XmlEnum("016")>
    Item016
    <XmlEnum("017")>
    Item017
    <XmlEnum("019")>
    Item019
    <XmlEnum("020")>
    Item020
    <XmlEnum("021")>
    Item021
    <XmlEnum("022")>
    Item022
    <XmlEnum("023")>
    Item023
    <XmlEnum("024")>
    Item024
    <XmlEnum("027")>
    Item027
    <XmlEnum("028")>
    Item028
    <XmlEnum("030")>
    Item030
    <XmlEnum("031")>
    Item031
    <XmlEnum("032")>
    Item032
    <XmlEnum("033")>
    Item033
    <XmlEnum("036")>
    Item036
    <XmlEnum("037")>
    Item037
    <XmlEnum("038")>
    Item038
    <XmlEnum("039")>
    Item039
    <XmlEnum("040")>
    Item040
    <XmlEnum("043")>
    Item043
    <XmlEnum("045")>
    Item045
    <XmlEnum("046")>
    Item046
    <XmlEnum("050")>
    Item050
    <XmlEnum("052")>
    Item052
    <XmlEnum("053")>
    Item053
    <XmlEnum("054")>
    Item054
    <XmlEnum("055")>
    Item055
    <XmlEnum("056")>
    Item056
    <XmlEnum("059")>
    Item059
    <XmlEnum("060")>
    Item060
    <XmlEnum("062")>
    Item062
    <XmlEnum("063")>
    Item063
    <XmlEnum("064")>
    Item064
    <XmlEnum("065")>
    Item065
    <XmlEnum("067")>
    Item067
    <XmlEnum("070")>
    Item070
    <XmlEnum("071")>
    Item071
    <XmlEnum("072")>
    Item072
    <XmlEnum("073")>
    Item073
    <XmlEnum("074")>
    Item074
    <XmlEnum("076")>
    Item076
    <XmlEnum("077")>
    Item077
    <XmlEnum("079")>
    Item079
    <XmlEnum("081")>
    Item081
    <XmlEnum("082")>
    Item082
    <XmlEnum("087")>
    Item087
    <XmlEnum("088")>
    Item088
    <XmlEnum("089")>
    Item089
    <XmlEnum("090")>
    Item090
    <XmlEnum("091")>
    Item091
    <XmlEnum("092")>
    Item092
    <XmlEnum("094")>
    Item094
    <XmlEnum("095")>
    Item095
    <XmlEnum("096")>
    Item096
    <XmlEnum("097")>
    Item097
    <XmlEnum("098")>
    Item098
    <XmlEnum("099")>
    Item099
    <XmlEnum("100")>
    Item100
    <XmlEnum("101")>
    Item101
    <XmlEnum("103")>
    Item103
    <XmlEnum("104")>
    Item104
    <XmlEnum("105")>
    Item105
    <XmlEnum("106")>
    Item106
    <XmlEnum("108")>
    Item108
    ''' <summary>
    ''' Codes jump from 108 to 452, yet Item452 has the numeric value 77, its position in the
    ''' list. Inserting a member anywhere shifts the numeric value of every member after it.
    ''' </summary>
    <XmlEnum("452")>
    Item452
    <XmlEnum("453")>
    Item453
    <XmlEnum("465")>
    Item465
    <XmlEnum("468")>
    Item468
    <XmlEnum("469")>
    Item469
    <XmlEnum("470")>
    Item470
    <XmlEnum("471")>
    Item471
    <XmlEnum("472")>
    Item472
    <XmlEnum("473")>
    Item473
    <XmlEnum("474")>
    Item474
    <XmlEnum("475")>
    Item475
    <XmlEnum("476")>
    Item476
    <XmlEnum("477")>
    Item477
    <XmlEnum("478")>
    Item478
    <XmlEnum("479")>
    Item479
    <XmlEnum("480")>
    Item480
    <XmlEnum("481")>
    Item481
    <XmlEnum("482")>
    Item482
    <XmlEnum("483")>
    Item483
    <XmlEnum("484")>
    Item484
    <XmlEnum("485")>
    Item485
    <XmlEnum("486")>
    Item486
    <XmlEnum("487")>
    Item487
    ''' <summary>
    ''' Code 495 follows 487 directly in value, with Item487 at 99 and Item495 at 100.
    ''' </summary>
    <XmlEnum("495")>
    Item495
    <XmlEnum("496")>
    Item496
    <XmlEnum("497")>
    Item497
    <XmlEnum("498")>
    Item498
    <XmlEnum("499")>
    Item499
    <XmlEnum("500")>
    Item500
    <XmlEnum("501")>
    Item501
    <XmlEnum("502")>
    Item502
    <XmlEnum("503")>
    Item503
    <XmlEnum("504")>
    Item504
    <XmlEnum("505")>
    Item505
    <XmlEnum("506")>
    Item506
    <XmlEnum("507")>
    Item507
    <XmlEnum("508")>
    Item508
    <XmlEnum("509")>
    Item509
    <XmlEnum("510")>
    Item510
    <XmlEnum("511")>
    Item511
    <XmlEnum("512")>
    Item512
    <XmlEnum("513")>
    Item513
    <XmlEnum("514")>
    Item514
    <XmlEnum("515")>
    Item515
    <XmlEnum("516")>
    Item516
    <XmlEnum("517")>
    Item517
    <XmlEnum("518")>
    Item518
    <XmlEnum("519")>
    Item519
    <XmlEnum("520")>
    Item520
    <XmlEnum("521")>
    Item521
    <XmlEnum("522")>
    Item522
    <XmlEnum("523")>
    Item523
    <XmlEnum("524")>
    Item524
    <XmlEnum("525")>
    Item525
    <XmlEnum("526")>
    Item526
    <XmlEnum("527")>
    Item527
    <XmlEnum("528")>
    Item528
    <XmlEnum("529")>
    Item529
    <XmlEnum("530")>
    Item530
    <XmlEnum("531")>
    Item531
    <XmlEnum("532")>
    Item532
    <XmlEnum("533")>
    Item533
    <XmlEnum("534")>
    Item534
    <XmlEnum("535")>
    Item535
    <XmlEnum("536")>
    Item536
    <XmlEnum("537")>
    Item537
    <XmlEnum("538")>
    Item538
    <XmlEnum("539")>
    Item539
    <XmlEnum("540")>
    Item540
    <XmlEnum("541")>
    Item541
    <XmlEnum("542")>
    Item542
    <XmlEnum("543")>
    Item543
    <XmlEnum("544")>
    Item544
    <XmlEnum("545")>
    Item545
    <XmlEnum("546")>
    Item546
    <XmlEnum("547")>
    Item547
    <XmlEnum("548")>
    Item548
    <XmlEnum("549")>
    Item549
    <XmlEnum("550")>
    Item550
    <XmlEnum("551")>
    Item551
    <XmlEnum("552")>
    Item552
    <XmlEnum("553")>
    Item553
    <XmlEnum("554")>
    Item554
    <XmlEnum("555")>
    Item555
    <XmlEnum("556")>
    Item556
    <XmlEnum("557")>
    Item557
    <XmlEnum("558")>
    Item558
    <XmlEnum("559")>
    Item559
    <XmlEnum("560")>
    Item560
    <XmlEnum("561")>
    Item561
    <XmlEnum("562")>
    Item562
    <XmlEnum("563")>
    Item563
    <XmlEnum("564")>
    Item564
    <XmlEnum("565")>
    Item565
    <XmlEnum("566")>
    Item566
    <XmlEnum("567")>
    Item567
    <XmlEnum("568")>
    Item568
    <XmlEnum("569")>
    Item569
    <XmlEnum("570")>
    Item570
    <XmlEnum("571")>
    Item571
    <XmlEnum("572")>
    Item572
    <XmlEnum("573")>
    Item573
    ''' <summary>
    ''' The codes jump again from 573 to 645: Item573 is 178 and Item645 is 179. Item654, the last
    ''' of 186 members, is 185.
    ''' </summary>
    <XmlEnum("645")>
    Item645
    <XmlEnum("646")>
    Item646
    <XmlEnum("650")>
    Item650
    <XmlEnum("651")>
    Item651
    <XmlEnum("652")>
    Item652
    <XmlEnum("653")>
    Item653
    <XmlEnum("654")>
    Item654
End Enum

''' <summary>
''' The five codes map to the numeric values 0 through 4, so Item3 is 2.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoSaidaGuiaConsulta
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
    <XmlEnum("4")>
    Item4
    ''' <summary>
    ''' Item5 is the last member, with the value 4. Any larger number cast to this type is undefined
    ''' and cannot be written.
    ''' </summary>
    <XmlEnum("5")>
    Item5
End Enum

''' <summary>
''' There are six codes here: Item6 serializes as "6", and its numeric value is 5.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoSaidaGuiaSADT
    <XmlEnum("1")>
    Item1
    <XmlEnum("2")>
    Item2
    <XmlEnum("3")>
    Item3
    <XmlEnum("4")>
    Item4
    <XmlEnum("5")>
    Item5
    ''' <summary>
    ''' CType from this type to st_tipoSaidaGuiaConsulta keeps the number. Item6, held as 5, would
    ''' become an undefined value there, which XmlSerializer will not write.
    ''' </summary>
    <XmlEnum("6")>
    Item6
End Enum

''' <summary>
''' There are no XmlEnum attributes here, so the member name itself is the XML text, and
''' renaming a member changes the output.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_tipoTransacao
    ''' <summary>
    ''' There are twenty-two names valued 0 to 21 in this order. An unassigned field holds
    ''' ENVIO_LOTE_GUIAS, and RECIBO_COMUNICACAO is 21.
    ''' </summary>
    ENVIO_LOTE_GUIAS
    SOLIC_DEMONSTRATIVO_RETORNO
    SOLIC_STATUS_PROTOCOLO
    SOLICITACAO_PROCEDIMENTOS
    PROTOCOLO_RECEBIMENTO
    SITUACAO_PROTOCOLO
    RESPOSTA_SOLICITACAO
    DEMONSTRATIVO_PAGAMENTO
    DEMONSTRATIVO_ANALISE_CONTA
    DEMONSTRATIVO_ODONTOLOGIA
    CANCELAMENTO_GUIA_RECIBO
    ''' <summary>
    ''' The underscores are part of the name and so appear in the XML text as written.
    ''' </summary>
    RE_APRESENTACAO_GUIA
    CANCELA_GUIA
    VERIFICA_ELEGIBILIDADE
    SITUACAO_ELEGIBILIDADE
    AUTORIZACAO_ODONTOLOGIA
    SOLICITA_STATUS_AUTORIZACAO
    STATUS_AUTORIZACAO
    ENVIO_ANEXO
    PROTOCOLO_RECEBIMENTO_ANEXO
    COMUNICACAO_BENEFICIARIO
    RECIBO_COMUNICACAO
End Enum

''' <summary>
''' These twenty-seven names are written as declared. RS is 0 and is the value of any unassigned
''' field, and AP is 26.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_UF
    RS
    SC
    PR
    SP
    MG
    RJ
    ES
    MS
    MT
    GO
    ''' <summary>
    ''' The brackets only escape a Visual Basic keyword. The member's name is TO, and it serializes
    ''' as "TO".
    ''' </summary>
    [TO]
    PA
    AM
    RO
    RR
    AC
    DF
    BA
    SE
    CE
    PI
    PB
    RN
    AL
    MA
    PE
    AP
End Enum

''' <summary>
''' Single letters serialize as written; A, M and D have the numeric values 0, 1 and 2.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_unidadeTempo
    ''' <summary>
    ''' [Enum].Parse is case-sensitive unless told otherwise, so "m" does not match M.
    ''' </summary>
    A
    M
    D
End Enum

''' <summary>
''' Dotted version strings cannot be identifiers, so XmlEnum maps Item20201 to "2.02.01" and
''' likewise for the others.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_versao
    ''' <summary>
    ''' ToString gives "Item20201", not "2.02.01", so version text for output must come from
    ''' XmlSerializer's XmlEnum mapping. Item20201 is 0 and Item20203 is 2.
    ''' </summary>
    <XmlEnum("2.02.01")>
    Item20201
    <XmlEnum("2.02.02")>
    Item20202
    <XmlEnum("2.02.03")>
    Item20203
End Enum

''' <summary>
''' U, M and D serialize as their names; this M is a separate type from st_unidadeTempo.M.
''' </summary>
<Serializable(), GeneratedCode("xsd", "4.0.30319.17929"), XmlType([Namespace]:="http://www.ans.gov.br/padroes/tiss/schemas")>
Public Enum st_viaDeAcesso
    ''' <summary>
    ''' Parsing by name checks this type's members only, so "A", a member of st_unidadeTempo, is
    ''' rejected here.
    ''' </summary>
    U
    M
    D
End Enum
