''' <summary>XMLBuilder2425 through the example's entry points, on the sample school's 2425 rows
''' (stubs/EscolaExemplo/*.2425.sql): one test per job, then the rules the jobs rest on.</summary>
Public Class XMLBuilder2425Tests

    ''' <summary>
    ''' Only the values after --versao, --responsavel, --email, --telefone and --fax are checked
    ''' directly. They come back in the moment-0 Extraccao header, in the order the first header
    ''' assertion lists them.
    ''' </summary>
    Private Shared ReadOnly Opcoes As String() = {"--profissional", "--recorrente", "--versao", "24.1", "--responsavel", "Ana Sousa",
        "--email", "secretaria@escola.pt", "--telefone", "253000000", "--fax", "253000001"}

    ''' <summary>A fresh copy of the sample school (the school row and the 2425 rows), plus any extra rows.</summary>
    Private Shared Sub EscolaExemplo(ParamArray extra As (Db As String, Sql As String)())
        ' Each extra pair names a database ("misi", "ident" or "basico" in these tests) and the
        ' SQL run against it. This lets a test add or change sample rows before the export reads
        ' them.
        School.OpenSample("2425", extra)
    End Sub

    ''' <summary>
    ''' Only the direct Aluno children of Alunos are returned, so the counts below are students, not
    ''' nested elements.
    ''' </summary>
    Private Shared Function Alunos(xml As XElement) As IEnumerable(Of XElement)
        Return xml.Element("Alunos").Elements("Aluno")
    End Function

    <Fact>
    Public Sub MomentoZeroPrintsTheHeaderAndEachEnrolledStudent()
        ' Every test opens the sample first, so rows changed by another test do not carry over.
        EscolaExemplo()

        ' This uses format "2425", school year 2024 and moment 0; the header's AnoEscolar becomes
        ' "2024/2025" and Momento "0".
        Dim xml = Example.Program.Momento("2425", 2024, 0, Opcoes)

        Dim e = xml.Element("Extraccao")
        Assert.Equal({"Ana Sousa", "secretaria@escola.pt", "253000000", "253000001", "24.1"},
                     {e.Element("NomeResponsavelPreenchimento").Value, e.Element("EmailResponsavel").Value, e.Element("TelefoneResponsavel").Value,
                      e.Element("FaxResponsavel").Value, e.Element("Software_versao").Value})
        Assert.Equal({"100377", "2024/2025", "0"}, {xml.Element("Codigo_Agrup").Value, xml.Element("AnoEscolar").Value, xml.Element("Momento").Value})
        ' 24 basic and secondary enrolments of June to August, 2 home-schooled, 2 professional, 2 recurrent, 2 Decree-Law 357
        Assert.Equal(32, Alunos(xml).Count())
        Dim beatriz = Aluno(xml, "Beatriz Lopes Ramos")
        ' The student number is an attribute of Aluno, while the document number and birth date
        ' are elements of Identificacao.
        Assert.Equal({"50101", "00350007", "2019-03-10", "2024-07-15"}, {beatriz.Attribute("NumerAl").Value, beatriz.Element("Identificacao").Element("BI").Value,
                     beatriz.Element("Identificacao").Element("DataNascimento").Value, beatriz.Descendants("SituacaoActual").Single().Attribute("DataAnotacao").Value})
        ' Each special kind of enrolment is checked by its own element appearing exactly once
        ' under the student.
        Assert.Single(Aluno(xml, "Marta Simões Queirós").Descendants("Profissional"))
        Assert.Single(Aluno(xml, "Rita Guerra Campos").Descendants("Recorrente"))
        Assert.Single(Aluno(xml, "Jorge Ferreira Vaz").Descendants("DL357"))
    End Sub

    <Fact>
    Public Sub MomentoPrintsTheClassesAndEachStudentWithThatPeriodsGradesAndAbsences()
        EscolaExemplo()

        Dim xml = Example.Program.Momento("2425", 2024, 2, Opcoes)

        Dim turmas = xml.Element("Turmas").Elements("Turma").ToList()
        Assert.Equal({"10_6ART", "11_7A", "12_CEF2", "12_PIEF", "12_VOC8", "14_10A", "14_10ART", "14_CEF10", "14_VOC10", "1_JI-A", "8_4A", "9_5A", "PROF_1_TGPSI1", "RecSecCH_10_REC10"},
                     turmas.Select(Function(t) t.Element("ID_Turma").Value).OrderBy(Function(t) t, StringComparer.Ordinal).ToArray())
        Dim t5A = turmas.Single(Function(t) t.Element("ID_Turma").Value = "9_5A")
        ' DT_ou_PT comes first, then each Professor as subject:teacher. 201234560 is both the
        ' DT_ou_PT and the teacher of 21101.
        Assert.Equal({"201234560", "21101:201234560", "21301:201234571"}, {t5A.Element("DT_ou_PT").Value}.Concat(
                     t5A.Elements("Professor").Select(Function(p) p.Element("Disciplina").Value & ":" & p.Element("ID_Professor").Value)).ToArray())
        Dim matilde = Aluno(xml, "Matilde Vieira Lima")
        Assert.Equal("Ana Lima", matilde.Descendants("DadosEE").Single().Element("Nome").Value)
        Assert.Equal({"Rua das Flores, 5", "030312", "912005155"}, {matilde.Element("Contacto").Element("Residencia").Element("Morada").Value,
                     matilde.Element("Contacto").Element("Residencia").Element("Freguesia").Value, matilde.Element("Contacto").Element("Telefone").Value})
        Assert.Equal({"100377", "9_5A"}, {matilde.Element("InformacaoEscolar").Element("Escola").Value, matilde.Descendants("Turma_ID").Single().Value})
        ' Moment 2 gives the first period's grades under P1. The absences of 2024-10-15 (I) and
        ' 2024-11-20 (J) fall in that period, giving fj1 fi1 on each subject.
        Assert.Equal({"P1:21101=3 fj1 fi1,21301=4 fj1 fi1"}, Avaliacoes(matilde))
        ' The professional student's first-period absence of 2024-10-21 (I) gives fj0 fi1.
        Assert.Equal({"P1:8101=12 fj0 fi1,8102=13 fj0 fi1"}, Avaliacoes(Aluno(xml, "Marta Simões Queirós")))
        Assert.Equal({"P1:4110=12 fj0 fi1,4210=13 fj0 fi1"}, Avaliacoes(Aluno(xml, "Rita Guerra Campos")))
        Assert.Equal("1", Aluno(xml, "Helena Correia Lobo").Descendants("DL357").Single().Element("Modalidade").Value)
        ' A student with no absences still prints fj0 fi0 rather than leaving the counts out.
        Assert.Equal({"P1:4110=12 fj0 fi0"}, Avaliacoes(Aluno(xml, "Helena Correia Lobo")))
    End Sub

    <Fact>
    Public Sub DomesticoPrintsOneElementPerHomeSchooledStudent()
        EscolaExemplo()

        Dim r = Example.Program.Domestico("2425", 2024, 1, Opcoes)

        ' Item1 holds the home-schooled students' Aluno elements, in the order asserted here.
        Assert.Equal({"Eva Marques Castro", "Simão Garcia Barros"}, r.Item1.Select(Function(a) a.Element("Identificacao").Element("Nome").Value).ToArray())
        ' Item2 is a separate list of two strings, one for each student returned in Item1.
        Assert.Equal({"00350119", "00350126"}, r.Item2.ToArray())
    End Sub

    <Fact>
    Public Sub AHomeSchooledStudentsGuardianIsPrintedWithTheirOwnPostalCode()
        ' Ana Castro, Eva's guardian, lives at a postal code that no student has.
        EscolaExemplo(("misi", "INSERT INTO T_Codigos_Postais (Id, Codigo, CP3, Localidade) VALUES (50003, '4710', '100', 'Braga');"),
                      ("ident", "UPDATE EncarregadoEducacao SET Fk_CodigoPostal = 50003 WHERE Pk_EncarregadoEducacao = 50017;"))

        ' Guardian row 50017 now points to postal code 50003, which was inserted just above. The
        ' output can only match if the export reads the guardian's own postal code rather than one
        ' shared with a student.
        Dim eva = Example.Program.Domestico("2425", 2024, 1, Opcoes).Item1.Single(Function(a) a.Element("Identificacao").Element("Nome").Value = "Eva Marques Castro")

        ' The CodigoPostal children follow the order of the row's Codigo, CP3 and Localidade
        ' columns: 4710, 100, Braga.
        Assert.Equal({"4710", "100", "Braga"}, eva.Descendants("DadosEE").Single().Element("Contacto").Element("CodigoPostal").Elements().Select(Function(e) e.Value).ToArray())
    End Sub

    <Fact>
    Public Sub EachMomentReadsTheEnrolmentsGradesAndAbsencesOfItsOwnWindow()
        EscolaExemplo()

        ' Moments 1, 3 and 4 are built from one opening of the sample, and each is checked against
        ' the date window its number selects.
        Dim m1 = Example.Program.Momento("2425", 2024, 1, Opcoes)
        Dim m3 = Example.Program.Momento("2425", 2024, 3, Opcoes)
        Dim m4 = Example.Program.Momento("2425", 2024, 4, Opcoes)

        ' enrolled on 2024-10-07: after moment 1's date (the first period's start)
        Assert.DoesNotContain(Alunos(m1), Function(a) a.Element("Identificacao").Element("Nome").Value = "Afonso Brito Leal")
        ' Afonso is present by moment 3; moment 2 is not checked here.
        Assert.Single(Alunos(m3), Function(a) a.Element("Identificacao").Element("Nome").Value = "Afonso Brito Leal")
        ' Moment 1 carries no period grades at all, so the list is empty.
        Assert.Empty(Avaliacoes(Aluno(m1, "Matilde Vieira Lima")))
        ' each subject line has absences on 2024-10-15 (I), 2024-11-20 (J), 2025-02-10 (I), 2025-05-12 (J), 2025-05-13 (I)
        Assert.Equal({"P2:21101=4 fj0 fi1,21301=3 fj0 fi1"}, Avaliacoes(Aluno(m3, "Matilde Vieira Lima")))
        Assert.Equal({"P3:21101=4 fj1 fi1,21301=5 fj1 fi1", "EX:21101= fj0 fi0,21301= fj0 fi0", "FN:21101= fj2 fi3,21301= fj2 fi3"},
                     Avaliacoes(Aluno(m4, "Matilde Vieira Lima")))
        ' secondary: internal final grades 15 and 16, a national exam of 150 points in 4110
        Assert.Equal({"P3:4110=14 fj1 fi1,4330=17 fj1 fi1", "EX:4110=150 fj0 fi0,4330= fj0 fi0", "FN:4110=15 fj2 fi3,4330=16 fj2 fi3"},
                     Avaliacoes(Aluno(m4, "Leonor Antunes Sá")))
        ' professional absences on 2024-10-21 (I), 2025-02-17 (J), 2025-05-19 (I); the final grade is the exam's
        Assert.Equal({"P2:8101=13 fj1 fi0,8102=14 fj1 fi0"}, Avaliacoes(Aluno(m3, "Marta Simões Queirós")))
        Assert.Equal("FN:8101=14 fj1 fi2,8102= fj1 fi2", Avaliacoes(Aluno(m4, "Marta Simões Queirós")).Single(Function(a) a.StartsWith("FN")))
        ' vocational modules graded on 2024-11-29, 2025-03-14 and 2025-06-06
        Assert.Equal("M2 Oficina", Aluno(m3, "Clara Sousa Fonseca").Descendants("Modulo").Single().Value)
    End Sub

    <Fact>
    Public Sub AGroupedClassIsExportedAsItsPrincipalWithBothClassesTeachers()
        EscolaExemplo()

        Dim xml = Example.Program.Momento("2425", 2024, 1, Opcoes)

        Dim turmas = xml.Element("Turmas").Elements("Turma").ToList()
        ' The grouped class 11_7B gets no Turma element of its own.
        Assert.DoesNotContain(turmas, Function(t) t.Element("ID_Turma").Value = "11_7B")
        Dim t7A = turmas.Single(Function(t) t.Element("ID_Turma").Value = "11_7A")
        ' Within each Professor the ID_Professor values are joined by commas, so subject 31101
        ' shows two teachers under the single 11_7A element.
        Assert.Equal({"31101:201234571,201234593", "31301:201234582"}, t7A.Elements("Professor").Select(Function(p) p.Element("Disciplina").Value & ":" &
                     String.Join(",", p.Elements("ID_Professor").Select(Function(i) i.Value))).ToArray())
        ' The student's class is printed as the principal, 11_7A.
        Assert.Equal("11_7A", Aluno(xml, "Bruna Quintas Mota").Descendants("Turma_ID").Single().Value)
    End Sub

    <Fact>
    Public Sub EachKindOfEnrolmentHasItsEducationLevel()
        EscolaExemplo()

        Dim xml = Example.Program.Momento("2425", 2024, 1, Opcoes)

        ' Descendants walks EnsinoMatricula depth first. An element with children is written as
        ' its name only and a leaf as name=value, so "Basico RegularEB CicloEB=1 AnoEB=4" is
        ' Basico holding RegularEB, which holds the two leaves.
        Dim nivel = Function(nome As String) String.Join(" ", Aluno(xml, nome).Element("InformacaoEscolar").Element("EnsinoMatricula").Descendants().
            Select(Function(x) If(x.HasElements, x.Name.LocalName, x.Name.LocalName & "=" & x.Value)))
        ' PreEscolar is an empty leaf, hence the trailing "=".
        Assert.Equal("PreEscolar=", nivel("Beatriz Lopes Ramos"))
        Assert.Equal("Basico RegularEB CicloEB=1 AnoEB=4", nivel("Lara Pinto Costa"))
        Assert.Equal("Basico RegularEB CicloEB=2 AnoEB=5", nivel("Matilde Vieira Lima"))
        Assert.Equal("Basico RegularEB CicloEB=3 AnoEB=7", nivel("Bruna Quintas Mota"))
        Assert.Equal("Secundario RegularCH Ano=10 Curso=1", nivel("Leonor Antunes Sá"))
        Assert.Equal("Basico CEFEB Tipo=2 Curso=762", nivel("Sofia Batista Neves"))
        Assert.Equal("Basico PIEFEB CicloEB=2", nivel("Vasco Teixeira Melo"))
        Assert.Equal("Basico VocacionalEB CicloEB=3 DuracaoCurso=2 Ano=1", nivel("Clara Sousa Fonseca"))
        Assert.Equal("Basico ArtisticoEB CicloEB=2 AnoEB=6 Regime=2 Curso=4", nivel("Henrique Lobo Sampaio"))
        ' The leaf order differs by kind: secondary artistic lists Curso before Regime, while
        ' basic artistic lists Regime first.
        Assert.Equal("Secundario Artistico Ano=10 Curso=21 Regime=3", nivel("Lucas Morais Viana"))
        Assert.Equal("Secundario CEF Tipo=6 Curso=812", nivel("Inês Domingues Leite"))
        Assert.Equal("Secundario Vocacional DuracaoCurso=2 Ano=2 AreaFormacao=811", nivel("Martim Gaspar Rebelo"))
        Assert.Equal("Basico DomesticoEB CicloEB=1 AnoEB=3", nivel("Eva Marques Castro"))
        Assert.Equal("Secundario Individual Ano=11", nivel("Simão Garcia Barros"))
        Assert.Equal("Secundario Profissional Ano=1 Curso=5002", nivel("Pedro Tavares Amaral"))
        Assert.Equal("Secundario Recorrente Ano=10 Rec_Curso=5003 RegimeFrequencia=0", nivel("Nuno Cordeiro Valente"))
        Assert.Equal("Secundario DL357 Modalidade=2", nivel("Jorge Ferreira Vaz"))
    End Sub

    <Fact>
    Public Sub AStudentWithoutAnEducationLevelStopsMomentAndIsLeftOutOfMomentZero()
        ' an enrolment in 5A at level 17, which no loader of education levels reads
        EscolaExemplo(
            ("ident", "INSERT INTO IdentAluno (Pk_IdentAluno, NumeroProcesso, Nome, Id_TipoDocIdent, OutroDocIdent) VALUES (50099, 50099, 'Rui Sem Nivel', 3, 'P050099');"),
            ("basico", "INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Fk_Nivel, Fk_SituacaoDaMatricula, Fk_EncarregadoEducacao, DataMatricula, ExportaAlunoMISI) VALUES (50199, 50099, 50203, 17, 1, 50005, '2024-07-15 00:00:00', 1);
                        INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula) VALUES (501991, 50199, 50031, 1);"))

        ' ThrowsAny accepts Exception or any subtype. The message begins with the student's
        ' OutroDocIdent, P050099, then the name.
        Dim erro = Assert.ThrowsAny(Of Exception)(Function() Example.Program.Momento("2425", 2024, 1, Opcoes))
        Assert.Equal("P050099 - Rui Sem Nivel nivel de ensino não identificado", erro.Message)

        ' Moment 0 runs on the same rows right after the failure and does not throw.
        Dim zero = Example.Program.Momento("2425", 2024, 0, Opcoes)
        ' The count is still 32, the sample's own total, so the level-17 enrolment is skipped
        ' rather than printed without a level.
        Assert.Equal(32, Alunos(zero).Count())
        Assert.DoesNotContain(Alunos(zero), Function(a) a.Element("Identificacao").Element("Nome").Value = "Rui Sem Nivel")
    End Sub

End Class
