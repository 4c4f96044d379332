''' <summary>XMLBuilder2324 through the example's entry points: on the sample school's 2324 rows
''' (stubs/EscolaExemplo/*.2324.sql) for each job and rule, and on a small school of its own for the
''' error path of a student without an education level.</summary>
Public Class XMLBuilder2324Tests

    ''' <summary>
    ''' Same roles as the options in the 2122 tests, in a different order. The header checks show
    ''' each value follows its flag, not its position.
    ''' </summary>
    Private Shared ReadOnly Cabecalho As String() = {"--profissional", "--recorrente", "--versao", "3.1", "--responsavel", "Ana Diretora",
        "--email", "ana@escola.pt", "--telefone", "253000000", "--fax", "253000001"}

    ''' <summary>A fresh copy of the sample school: the school row and the 2324 rows.</summary>
    Private Shared Sub EscolaExemplo()
        School.OpenSample("2324")
    End Sub

    <Fact>
    Public Sub MomentoZeroPrintsTheHeaderAndEachEnrolledStudent()
        EscolaExemplo()

        ' Moment 0, with year 2023 printed as "2023/2024".
        Dim xml = Example.Program.Momento("2324", 2023, 0, Cabecalho)

        Dim e = xml.Element("Extraccao")
        Assert.Equal({"Ana Diretora", "ana@escola.pt", "253000000", "253000001", "3.1"},
                     {e.Element("NomeResponsavelPreenchimento").Value, e.Element("EmailResponsavel").Value, e.Element("TelefoneResponsavel").Value,
                      e.Element("FaxResponsavel").Value, e.Element("Software_versao").Value})
        Assert.Equal("2023/2024", xml.Element("AnoEscolar").Value)
        ' 26 basic and secondary enrolments, 3 home-schooled, 2 professional, 2 recurrent, 2 Decree-Law 357
        Assert.Equal(35, xml.Element("Alunos").Elements("Aluno").Count())
        Dim ana = Aluno(xml, "Ana Sousa")
        Assert.Equal("2019-05-02", ana.Element("Identificacao").Element("DataNascimento").Value)
        Assert.Equal("30000001", ana.Element("Identificacao").Element("BI").Value)
        ' The annotation date is per student: Gina Luz's below differs from Ana's.
        Assert.Equal("2023-07-10", ana.Element("InformacaoEscolar").Element("SituacaoActual").Attribute("DataAnotacao").Value)
        Assert.Equal("2023-07-12", Aluno(xml, "Gina Luz").Element("InformacaoEscolar").Element("SituacaoActual").Attribute("DataAnotacao").Value)
    End Sub

    <Fact>
    Public Sub MomentoPrintsTheClassesAndTheStudentsWithThatPeriodsGradesAndAbsences()
        EscolaExemplo()

        ' Moment 2 reports period 1, so every evaluation below is tagged P1.
        Dim xml = Example.Program.Momento("2324", 2023, 2, Cabecalho)

        Assert.Equal("2", xml.Element("Momento").Value)
        ' Contains checks membership only, so other classes and their order are not tested here.
        Dim turmas = xml.Descendants("Turmas").Elements("Turma").Select(Function(t) t.Element("ID_Turma").Value).ToList()
        Assert.Contains("9_5A", turmas)
        Assert.Contains("PROF_1_10PROF", turmas)
        Assert.Contains("RecSecTec_11_11REC", turmas)
        Dim eva = Aluno(xml, "Eva Martins")
        Assert.Equal("EE de Eva Martins", eva.Descendants("EncarregadoEducacao").Single().Element("DadosEE").Element("Nome").Value)
        Assert.Equal("Rua do Souto 5", eva.Element("Contacto").Element("Residencia").Element("Morada").Value)
        Assert.Equal({"P1:103=3 fj1 fi1"}, Avaliacoes(eva))
        Assert.Equal({"P1:301=12 fj0 fi1"}, Avaliacoes(Aluno(xml, "Iris Frade")))
        Assert.Equal({"P1:302=12 fj0 fi1"}, Avaliacoes(Aluno(xml, "Lara Simoes")))
        ' This Decree-Law 357 student has Modalidade 1, while Hélio Vale in the level test has 2.
        Assert.Equal("1", Aluno(xml, "Gina Luz").Descendants("DL357").Single().Element("Modalidade").Value)
        Assert.Equal({"P1:201=12 fj0 fi0"}, Avaliacoes(Aluno(xml, "Gina Luz")))
    End Sub

    <Fact>
    Public Sub DomesticoPrintsOneElementPerHomeSchooledStudent()
        EscolaExemplo()

        Dim r = Example.Program.Domestico("2324", 2023, 1, Cabecalho)

        ' Three home-schooled students in this order, with Item2 holding their document numbers in
        ' the same order.
        Assert.Equal({"Dinis Pais", "Edite Reis", "Fabio Lima"}, r.Item1.Select(Function(a) a.Element("Identificacao").Element("Nome").Value).ToArray())
        Assert.Equal({"30000027", "30000028", "30000029"}, r.Item2.ToArray())
    End Sub

    <Fact>
    Public Sub AGuardianWithAPassportIsPrintedWithoutCheckDigits()
        EscolaExemplo()

        Dim xml = Example.Program.Momento("2324", 2023, 1, Cabecalho)

        Dim bi = Aluno(xml, "Dinis Pais").Descendants("DadosEE").Single().Element("BI")
        ' Comparing the whole serialized element pins the single Tipo attribute and the plain
        ' number with no other content.
        Assert.Equal("<BI Tipo=""3"">P4052700</BI>", bi.ToString())
    End Sub

    <Fact>
    Public Sub ATransferredStudentIsPrintedWithTheSchoolHeWentTo()
        ' Ana Sousa's enrolment (40001) was transferred on 2 October to another school.
        School.OpenSample("2324", ("basico", "UPDATE M_Matricula SET Fk_SituacaoDaMatricula = 3, DataSituacaoDaMatricula = '2023-10-02 00:00:00' WHERE Pk_Matricula = 40001;
            INSERT INTO M_MatriculaTransferida (Pk_MatriculaTransferida, Fk_Matricula, Fk_TipologiaEscolaMISI, NomeEscola) VALUES (1, 40001, 2, 'Escola de Fafe');"))

        Dim xml = Example.Program.Momento("2324", 2023, 2, Cabecalho)

        Dim para = Aluno(xml, "Ana Sousa").Element("InformacaoEscolar").Element("TransferidoPara")
        ' The ?. lets a missing TransferidoPara give Nothing values and fail the comparison
        ' instead of throwing.
        Assert.Equal({"2", "Escola de Fafe"}, {para?.Attribute("Destino").Value, para?.Value})
    End Sub

    <Fact>
    Public Sub EachMomentReadsTheGradesAndAbsencesOfItsOwnPeriod()
        EscolaExemplo()

        ' Moment 3 reads period 2 and moment 4 reads period 3 plus the EX and FN rows.
        Dim m3 = Example.Program.Momento("2324", 2023, 3, Cabecalho)
        Dim m4 = Example.Program.Momento("2324", 2023, 4, Cabecalho)

        ' one justified and one unjustified absence in each period; professional: unjustified in
        ' periods 1 and 3, justified in period 2
        Assert.Equal({"P2:103=4 fj1 fi1"}, Avaliacoes(Aluno(m3, "Eva Martins")))
        Assert.Equal({"P2:301=13 fj1 fi0"}, Avaliacoes(Aluno(m3, "Iris Frade")))
        ' FN adds one justified and one unjustified absence from each of three periods: fj3 fi3.
        ' EX and FN carry no grade here.
        Assert.Equal({"P3:103=4 fj1 fi1", "EX:103= fj0 fi0", "FN:103= fj3 fi3"}, Avaliacoes(Aluno(m4, "Eva Martins")))
        ' Only the period 3 row is checked for the professional student.
        Assert.Equal("P3:301=14 fj0 fi1", Avaliacoes(Aluno(m4, "Iris Frade")).First())
    End Sub

    <Fact>
    Public Sub AGroupedClassIsExportedAsItsPrincipalWithBothClassesTeachers()
        EscolaExemplo()

        Dim xml = Example.Program.Momento("2324", 2023, 1, Cabecalho)

        Dim turmas = xml.Descendants("Turmas").Elements("Turma").ToList()
        ' The grouped class 7B is not exported on its own.
        Assert.DoesNotContain(turmas, Function(t) t.Element("ID_Turma").Value = "11_7B")
        Dim t7A = turmas.Single(Function(t) t.Element("ID_Turma").Value = "11_7A")
        ' The principal class lists its own teacher first, then 7B's.
        Assert.Equal({"241000002", "241000003"}, t7A.Descendants("ID_Professor").Select(Function(p) p.Value).ToArray())
        ' a student of 7B is enrolled in the principal class
        Assert.Equal("11_7A", Aluno(xml, "Ines Rocha").Descendants("Turma_ID").Single().Value)
    End Sub

    <Fact>
    Public Sub EachKindOfEnrolmentHasItsEducationLevel()
        EscolaExemplo()

        Dim xml = Example.Program.Momento("2324", 2023, 0, Cabecalho)

        ' Walks every descendant of EnsinoMatricula in document order. An element with children
        ' gives its name, and a leaf gives name=value. So Basico/RegularEB/CicloEB 1/AnoEB 1
        ' becomes "Basico RegularEB CicloEB=1 AnoEB=1", and an empty PreEscolar leaf becomes
        ' "PreEscolar=".
        Dim nivel = Function(nome As String) String.Join(" ", Aluno(xml, nome).Element("InformacaoEscolar").Element("EnsinoMatricula").Descendants().
            Select(Function(x) If(x.HasElements, x.Name.LocalName, x.Name.LocalName & "=" & x.Value)))
        Assert.Equal("PreEscolar=", nivel("Ana Sousa"))
        Assert.Equal("Basico RegularEB CicloEB=1 AnoEB=1", nivel("Carla Dias"))
        Assert.Equal("Basico RegularEB CicloEB=2 AnoEB=6", nivel("Filipe Nunes"))
        Assert.Equal("Basico RegularEB CicloEB=3 AnoEB=8", nivel("Joao Pires"))
        Assert.Equal("Secundario RegularCH Ano=10 Curso=1", nivel("Luis Moura"))
        Assert.Equal("Basico ArtisticoEB CicloEB=2 AnoEB=5 Regime=1 Curso=4", nivel("Nuno Vaz"))
        Assert.Equal("Secundario Artistico Ano=10 Curso=21 Regime=3", nivel("Rita Leal"))
        Assert.Equal("Basico CEFEB Tipo=2 Curso=611", nivel("Sara Melo"))
        Assert.Equal("Secundario CEF Tipo=6 Curso=612", nivel("Vasco Neves"))
        Assert.Equal("Basico PIEFEB CicloEB=3", nivel("Xana Prata"))
        Assert.Equal("Basico VocacionalEB CicloEB=2 DuracaoCurso=1 Ano=1", nivel("Zeca Mota"))
        Assert.Equal("Secundario Vocacional DuracaoCurso=2 Ano=2 AreaFormacao=811", nivel("Celia Sena"))
        Assert.Equal("Basico DomesticoEB CicloEB=1 AnoEB=2", nivel("Dinis Pais"))
        Assert.Equal("Secundario Individual Ano=11", nivel("Fabio Lima"))
        Assert.Equal("Secundario Profissional Ano=1 Curso=5123", nivel("Iris Frade"))
        Assert.Equal("Secundario Recorrente Ano=11 Rec_Curso=62 RegimeFrequencia=1", nivel("Lara Simoes"))
        Assert.Equal("Secundario DL357 Modalidade=2", nivel("Hélio Vale"))
    End Sub

    <Fact>
    Public Sub AStudentWithoutAnEducationLevelStopsMomentAndIsLeftOutOfMomentZero()
        ' one enrolment at level 17, which no loader of education levels reads
        School.Open(
            ("ident", "INSERT INTO Escola (Pk_Escola, CodigoEscola) VALUES (1, '100377');
                       INSERT INTO EscolasAgrupamento (Pk_EscolaAgrupamento, CodigoEscolaMISI) VALUES (1, '100377');
                       INSERT INTO AnoLectivo (Pk_AnoLectivo, Ano, P1DataInicio, P1DataFim, P2DataInicio, P2DataFim, P3DataInicio, P3DataFim) VALUES
                         (1, 2023, '2023-09-13 00:00:00', '2023-12-15 00:00:00', '2024-01-03 00:00:00', '2024-03-22 00:00:00', '2024-04-08 00:00:00', '2024-06-14 00:00:00');
                       INSERT INTO IdentAluno (Pk_IdentAluno, NumeroProcesso, Nome, Id_TipoDocIdent, OutroDocIdent) VALUES (7, 7, 'Rui Sem Nivel', 3, 'P123456');
                       INSERT INTO EncarregadoEducacao (Pk_EncarregadoEducacao, Tipo, Nome, IdTipoDoc, DocIdent, Sexo, Nif) VALUES (8, 1, 'Ana Sem Nivel', 5, '123456780ZZ1', 'F', '210000008');"),
            ("basico", "INSERT INTO M_Turma (Pk_Turma, Fk_Ano, Fk_Escola, Designacao, AnoLectivo) VALUES (1, 11, 1, '7A', 2023);
                        INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Fk_Nivel, Fk_SituacaoDaMatricula, Fk_EncarregadoEducacao, DataMatricula, ExportaAlunoMISI) VALUES (1, 7, 1, 17, 1, 8, '2023-07-10 00:00:00', 1);
                        INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma, Fk_MatrizCurricular) VALUES (1, 1, 1);
                        INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES (1, 1);
                        INSERT INTO M_DisciplinaTurmaMISI (Fk_Turma, Fk_MatrizCurricular, CodigoMISI, ExportarParaMISI, AppItem) VALUES (1, 1, 104, 1, 2);
                        INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula) VALUES (1, 1, 1, 1);"))

        ' The message starts with the student's OutroDocIdent, P123456.
        Dim erro = Assert.ThrowsAny(Of Exception)(Function() Example.Program.Momento("2324", 2023, 1, Cabecalho))
        Assert.Equal("P123456 - Rui Sem Nivel nivel de ensino não identificado", erro.Message)

        Dim zero = Example.Program.Momento("2324", 2023, 0, Cabecalho)
        ' The only student is skipped, so Alunos is present but empty.
        Assert.Empty(zero.Element("Alunos").Elements("Aluno"))
    End Sub

End Class
