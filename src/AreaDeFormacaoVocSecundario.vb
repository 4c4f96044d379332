Imports System.ComponentModel

''' <summary>
''' Each member's value is the three-digit area code itself, and its name is that code prefixed with
''' c. Renumbering a member would change the exported code. Codes group by their first two digits:
''' 210 to 219, 220 to 229, and so on. Numbers inside a range are often absent, such as 216 to 218
''' or 224. Casting such a number gives a value with no name and no Description.
''' </summary>
Public Enum AreaDeFormacaoVocSecundario As Integer
    ''' <summary>
    ''' In each group, the code ending in 0 whose Description is marked (*) is the broad heading.
    ''' </summary>
    <Description("Artes(*)")>
    c210 = 210
    ''' <summary>
    ''' The heading of a group is the code divided by ten, rounded down, then multiplied by ten. For
    ''' 213 that is 213 \ 10 = 21, and 21 * 10 = 210, which is Artes(*).
    ''' </summary>
    <Description("Belas Artes")>
    c211 = 211
    <Description("Artes do Espectáculo")>
    c212 = 212
    <Description("Audiovisuais e produção dos media")>
    c213 = 213
    <Description("Design")>
    c214 = 214
    ''' <summary>
    ''' 215 is the last specific code before the catch-all 219. ToString on CType(216,
    ''' AreaDeFormacaoVocSecundario) returns the digits "216", not a c-prefixed name, and
    ''' Enum.IsDefined returns False for it.
    ''' </summary>
    <Description("Artesanato")>
    c215 = 215
    ''' <summary>
    ''' In each group, the code ending in 9 covers programmes not classified in another area.
    ''' </summary>
    <Description("Artes - programas não classificados noutra área de formação")>
    c219 = 219
    ''' <summary>
    ''' The c prefix exists because a Visual Basic identifier cannot begin with a digit. Enum.Parse
    ''' accepts either "c220" or the bare "220", but bare digits such as "224" parse without error
    ''' into an unnamed value.
    ''' </summary>
    <Description("Humanidades(*)")>
    c220 = 220
    <Description("Religião e teologia")>
    c221 = 221
    <Description("Línguas e literaturas estrangeiras")>
    c222 = 222
    ''' <summary>
    ''' Between 223 and 229 only 225 and 226 are defined, so 224, 227 and 228 all lack names.
    ''' </summary>
    <Description("Língua e literatura materna")>
    c223 = 223
    <Description("História e arqueologia")>
    c225 = 225
    <Description("Filosofia e ética")>
    c226 = 226
    <Description("Humanidades - programas não classificados noutra área de formação")>
    c229 = 229
    ''' <summary>
    ''' In the 300s the headings are 310, 320, 340 and 380. No 330, 350, 360 or 370 exist, so a
    ''' heading cannot be reached by stepping ten from the previous one.
    ''' </summary>
    <Description("Ciências sociais e do comportamento(*)")>
    c310 = 310
    <Description("Psicologia")>
    c311 = 311
    <Description("Sociologia e outros estudos")>
    c312 = 312
    <Description("Ciência política e cidadania")>
    c313 = 313
    <Description("Economia")>
    c314 = 314
    <Description("Ciências sociais e do comportamento - programas não classificados noutra área de formação")>
    c319 = 319
    ''' <summary>
    ''' This group has only two specific codes, 321 and 322, before its catch-all 329.
    ''' </summary>
    <Description("Informação e jornalismo(*)")>
    c320 = 320
    <Description("Jornalismo e reportagem")>
    c321 = 321
    <Description("Biblioteconomia, arquivo e documentação (BAD)")>
    c322 = 322
    ''' <summary>
    ''' Unlike the other catch-all texts, this Description capitalizes Programas. Code that
    ''' recognizes catch-alls should test for a final digit of 9 rather than match the text.
    ''' </summary>
    <Description("Informação e jornalismo - Programas não classificados noutra área de formação")>
    c329 = 329
    ''' <summary>
    ''' With seven specific codes, 341 to 347, this is the largest group in the enum.
    ''' </summary>
    <Description("Ciências empresariais(*)")>
    c340 = 340
    <Description("Comércio")>
    c341 = 341
    <Description("Marketing e publicidade")>
    c342 = 342
    <Description("Finanças, banca e seguros")>
    c343 = 343
    <Description("Contabilidade e fiscalidade")>
    c344 = 344
    <Description("Gestão e administração")>
    c345 = 345
    <Description("Secretariado e trabalho administrativo")>
    c346 = 346
    <Description("Enquadramento na organização/ empresa")>
    c347 = 347
    <Description("Ciências empresariais - programas não classificados noutra área de formação")>
    c349 = 349
    ''' <summary>
    ''' 380 stands alone, with no (*) marker and no sub-codes. 640 and 840 follow the same pattern.
    ''' </summary>
    <Description("Direito")>
    c380 = 380
    ''' <summary>
    ''' The 400s hold four headings spaced twenty apart: 420, 440, 460 and 480. For example, 461 \
    ''' 10 * 10 = 460 gives Matemática e estatística(*).
    ''' </summary>
    <Description("Ciências da vida(*)")>
    c420 = 420
    <Description("Biologia e bioquímica")>
    c421 = 421
    <Description("Ciências do ambiente")>
    c422 = 422
    <Description("Ciências da vida - programas não classificados noutra área de formação")>
    c429 = 429
    <Description("Ciências físicas(*)")>
    c440 = 440
    <Description("Física")>
    c441 = 441
    <Description("Química")>
    c442 = 442
    <Description("Ciências da terra")>
    c443 = 443
    <Description("Ciências físicas - programas não classificados noutra área de formação")>
    c449 = 449
    <Description("Matemática e estatística(*)")>
    c460 = 460
    <Description("Matemática")>
    c461 = 461
    <Description("Estatística")>
    c462 = 462
    <Description("Matemática e estatística - programas não classificados noutra área de formação")>
    c469 = 469
    <Description("Informática(*)")>
    c480 = 480
    <Description("Ciências informáticas")>
    c481 = 481
    <Description("Informática na óptica do utilizador")>
    c482 = 482
    <Description("Informática - programas não classificados noutra área de formação")>
    c489 = 489
    ''' <summary>
    ''' The 500s hold headings 520, 540 and 580, and 560 is absent. A code such as 561 would
    ''' therefore find no heading by the divide-by-ten rule.
    ''' </summary>
    <Description("Engenharia e técnicas afins(*)")>
    c520 = 520
    <Description("Metalurgia e metalomecânica")>
    c521 = 521
    <Description("Electricidade e energia")>
    c522 = 522
    <Description("Electrónica e automação")>
    c523 = 523
    <Description("Tecnologia dos processos químicos")>
    c524 = 524
    <Description("Construção e reparação de veículos a motor")>
    c525 = 525
    <Description("Engenharia e técnicas afins - programas não classificados noutra área de formação")>
    c529 = 529
    <Description("Indústrias transformadoras(*)")>
    c540 = 540
    <Description("Indústrias alimentares")>
    c541 = 541
    <Description("Indústrias do têxtil, vestuário, calçado e couro")>
    c542 = 542
    <Description("Materiais (indústrias da madeira, cortiça, papel, plástico, vidro e outros)")>
    c543 = 543
    <Description("Indústrias extractivas")>
    c544 = 544
    <Description("Indústrias transformadoras - programas não classificados noutra área de formação")>
    c549 = 549
    <Description("Arquitectura e construção(*)")>
    c580 = 580
    <Description("Arquitectura e urbanismo")>
    c581 = 581
    <Description("Construção civil e engenharia civil")>
    c582 = 582
    <Description("Arquitectura e construção - programas não classificados noutra área de formação")>
    c589 = 589
    ''' <summary>
    ''' 620 and its sub-codes 621 to 624 form the only full group in the 600s. The next member, 640,
    ''' stands alone.
    ''' </summary>
    <Description("Agricultura, silvicultura e pescas(*)")>
    c620 = 620
    <Description("Produção agrícola e animal")>
    c621 = 621
    <Description("Floricultura e jardinagem")>
    c622 = 622
    <Description("Silvicultura e caça")>
    c623 = 623
    <Description("Pescas")>
    c624 = 624
    <Description("Agricultura, silvicultura e pescas - programas não classificados noutra área de formação")>
    c629 = 629
    ''' <summary>
    ''' Applied to 640, the divide-by-ten rule gives 640 itself, so a standalone code acts as its
    ''' own heading even without the (*) marker.
    ''' </summary>
    <Description("Ciências veterinárias")>
    c640 = 640
    ''' <summary>
    ''' For 727 the rule gives 727 \ 10 * 10 = 720, Saúde(*), and 721 maps to 720 the same way. This
    ''' group has six specific codes because of the gap at 722.
    ''' </summary>
    <Description("Saúde(*)")>
    c720 = 720
    ''' <summary>
    ''' 722 is not a member, so Medicina at 721 is followed directly by 723.
    ''' </summary>
    <Description("Medicina")>
    c721 = 721
    <Description("Enfermagem")>
    c723 = 723
    <Description("Ciências dentárias")>
    c724 = 724
    <Description("Tecnologias de diagnóstico e terapêutica")>
    c725 = 725
    <Description("Terapia e reabilitação")>
    c726 = 726
    <Description("Ciências farmacêuticas")>
    c727 = 727
    <Description("Saúde - programas não classificados noutra área de formação")>
    c729 = 729
    ''' <summary>
    ''' The 700s contain only 720 and 760. A lookup for 740 or 780 has no member to return.
    ''' </summary>
    <Description("Serviços sociais(*)")>
    c760 = 760
    <Description("Serviços de apoio a crianças e jovens")>
    c761 = 761
    <Description("Trabalho social e orientação")>
    c762 = 762
    <Description("Serviços sociais - programas não classificados noutra área de formação")>
    c769 = 769
    <Description("Serviços pessoais(*)")>
    c810 = 810
    <Description("Hotelaria e restauração")>
    c811 = 811
    <Description("Turismo e lazer")>
    c812 = 812
    <Description("Desporto")>
    c813 = 813
    <Description("Serviços domésticos")>
    c814 = 814
    <Description("Cuidados de beleza")>
    c815 = 815
    <Description("Serviços pessoais - programas não classificados noutra área de formação")>
    c819 = 819
    ''' <summary>
    ''' Like 640, 840 has no sub-codes in 841 to 849 and is its own heading by the divide-by-ten
    ''' rule.
    ''' </summary>
    <Description("Serviços de transporte")>
    c840 = 840
    ''' <summary>
    ''' 850 and 860 are adjacent headings, so 859 and 860 sit next to each other with no gap between
    ''' the two groups.
    ''' </summary>
    <Description("Protecção do ambiente(*)")>
    c850 = 850
    <Description("Tecnologia de protecção do ambiente")>
    c851 = 851
    <Description("Ambientes naturais e vida selvagem")>
    c852 = 852
    <Description("Serviços de saúde pública")>
    c853 = 853
    <Description("Protecção do ambiente - programas não classificados noutra área de formação")>
    c859 = 859
    <Description("Serviços de segurança(*)")>
    c860 = 860
    <Description("Protecção de pessoas e bens")>
    c861 = 861
    <Description("Segurança e higiene no trabalho")>
    c862 = 862
    <Description("Segurança militar")>
    c863 = 863
    ''' <summary>
    ''' After 869 the only member is 999. Its prefix 99 has no heading because 990 is not defined,
    ''' so code that derives headings must handle 999 on its own.
    ''' </summary>
    <Description("Serviços de segurança - programas não classificados noutra área de formação")>
    c869 = 869
    ''' <summary>
    ''' 999 is the catch-all for an unknown or unspecified area. 0, the enum default, is not a
    ''' member.
    ''' </summary>
    <Description("Desconhecido ou não especificado")>
    c999 = 999

End Enum
