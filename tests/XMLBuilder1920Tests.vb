''' <summary>XMLBuilder1920 through the example's entry point: on the sample school's 1920 rows
''' (stubs/EscolaExemplo/*.1920.sql, school year 2019) for each job and rule, and on a small school
''' of its own for the error path of a student without an education level.</summary>
Public Class XMLBuilder1920Tests

    Private Shared ReadOnly Cabecalho As String() = {"--profissional", "--efa", "--recorrente", "--versao", "3.1", "--responsavel", "Ana Diretora",
        "--email", "ana@escola.pt", "--telefone", "253000000", "--fax", "253000001"}

    ''' <summary>A fresh copy of the sample school: the school row, the 1920 rows and any extra scripts.</summary>
    Private Shared Sub EscolaExemplo(ParamArray extra As (Db As String, Sql As String)())
        School.OpenSample("1920", extra)
    End Sub

    Private Shared Function Nomes(xml As XElement) As String()
        Return xml.Element("Alunos").Elements("Aluno").Select(Function(a) a.Element("Identificacao").Element("Nome").Value).ToArray()
    End Function

    Private Shared Function Turmas(xml As XElement) As List(Of String)
        Return xml.Descendants("Turmas").Elements("Turma").Select(Function(t) t.Element("ID_Turma").Value).ToList()
    End Function

    <Fact>
    Public Sub MomentoZeroPrintsTheHeaderAndEachEnrolledStudent()
        EscolaExemplo()

        Dim xml = Example.Program.Momento("1920", 2019, 0, Cabecalho)

        Dim e = xml.Element("Extraccao")
        Assert.Equal({"Ana Diretora", "ana@escola.pt", "253000000", "253000001", "3.1"},
                     {e.Element("NomeResponsavelPreenchimento").Value, e.Element("EmailResponsavel").Value, e.Element("TelefoneResponsavel").Value,
                      e.Element("FaxResponsavel").Value, e.Element("Software_versao").Value})
        Assert.Equal({"100377", "2019/2020", "0"}, {xml.Element("Codigo_Agrup").Value, xml.Element("AnoEscolar").Value, xml.Element("Momento").Value})
        ' 26 basic and secondary enrolments, 5 home-schooled, 2 professional, 2 recurrent, 2
        ' Decree-Law 357, 2 EFA
        Assert.Equal(39, Nomes(xml).Length)
        Assert.Contains("Nuno Ramos", Nomes(xml))
        Dim ana = Aluno(xml, "Ana Sousa")
        Assert.Equal("20001", ana.Attribute("NumerAl").Value)
        Assert.Equal({"Ana Sousa", "30000001", "0ZZ1", "2019-05-02", "F"},
                     {ana.Element("Identificacao").Element("Nome").Value, ana.Element("Identificacao").Element("BI").Value,
                      ana.Element("Identificacao").Element("BI").Attribute("DigitosControlo").Value,
                      ana.Element("Identificacao").Element("DataNascimento").Value, ana.Element("Identificacao").Element("Sexo").Value})
        Assert.Equal("2019-07-10", ana.Element("InformacaoEscolar").Element("SituacaoActual").Attribute("DataAnotacao").Value)
        Assert.Equal("2019-07-15", Aluno(xml, "Iris Frade").Element("InformacaoEscolar").Element("SituacaoActual").Attribute("DataAnotacao").Value)
        Assert.Equal("2019-07-12", Aluno(xml, "Gina Luz").Element("InformacaoEscolar").Element("SituacaoActual").Attribute("DataAnotacao").Value)
    End Sub

    <Fact>
    Public Sub MomentoPrintsTheClassesAndTheStudentsWithThatPeriodsGradesAndAbsences()
        EscolaExemplo()

        Dim xml = Example.Program.Momento("1920", 2019, 2, Cabecalho)

        Assert.Equal("2", xml.Element("Momento").Value)
        Dim t = Turmas(xml)
        Assert.Equal(15, t.Count)
        Assert.Contains("9_5A", t)
        Assert.Contains("PROF_1_10PROF", t)
        Assert.Contains("RecSecTec_11_11REC", t)
        ' 10CT has its own lesson length (T_DadosExtraTurma); the others keep 45 minutes
        Dim duracao = Function(id As String) xml.Descendants("Turmas").Elements("Turma").Single(Function(x) x.Element("ID_Turma").Value = id).
            Descendants("ID_Professor").Single().Attribute("DuracaoTempos").Value
        Assert.Equal({"50", "45"}, {duracao("14_10CT"), duracao("9_5A")})
        Dim efa = xml.Descendants("Turmas").Elements("Turma").Single(Function(x) x.Element("ID_Turma").Value = "EFA_EFA-B3")
        Assert.Equal({"8101", "8102"}, efa.Descendants("Disciplina").Select(Function(d) d.Value).ToArray())
        Assert.Equal({"241000004", "241000002"}, efa.Descendants("ID_Professor").Select(Function(p) p.Value).ToArray())
        Dim nuno = Aluno(xml, "Nuno Ramos")
        Assert.Equal("EFA_EFA-B3", nuno.Descendants("Turma_ID").Single().Value)
        Assert.Equal({"P1:8101=C fj0 fi0,8102= fj0 fi0"}, Avaliacoes(nuno))

        Dim eva = Aluno(xml, "Eva Martins")
        Assert.Equal("EE de Eva Martins", eva.Descendants("EncarregadoEducacao").Single().Element("DadosEE").Element("Nome").Value)
        Assert.Equal("5131", eva.Element("Filiacao").Element("Mae").Element("Profissao").Value)
        Assert.Equal({"Rua do Souto 5", "4700-001 Braga", "030101"},
                     {eva.Element("Contacto").Element("Residencia").Element("Morada").Value, eva.Element("Contacto").Element("Residencia").Element("CodigoPostal").Value,
                      eva.Element("Contacto").Element("Residencia").Element("Freguesia").Value})
        Assert.Equal("100377", eva.Element("InformacaoEscolar").Element("Escola").Value)
        Assert.Equal({"P1:103=3 fj1 fi1"}, Avaliacoes(eva))
        Dim iris = Aluno(xml, "Iris Frade")
        Assert.Equal("EE de aluno 20032", iris.Descendants("DadosEE").Single().Element("Nome").Value)
        Assert.Equal({"P1:301=12 fj0 fi1"}, Avaliacoes(iris))
        Assert.Equal({"P1:302=12 fj0 fi1"}, Avaliacoes(Aluno(xml, "Lara Simoes")))
        Assert.Equal("1", Aluno(xml, "Gina Luz").Descendants("DL357").Single().Element("Modalidade").Value)
        Assert.Equal({"P1:201=12 fj0 fi0"}, Avaliacoes(Aluno(xml, "Gina Luz")))
        Assert.Equal("2", Aluno(xml, "Dinis Pais").Descendants("AnoEB").Single().Value)
    End Sub

    <Fact>
    Public Sub EachMomentReadsTheGradesAndAbsencesOfItsOwnPeriod()
        EscolaExemplo()

        Dim m1 = Example.Program.Momento("1920", 2019, 1, Cabecalho)
        Dim m3 = Example.Program.Momento("1920", 2019, 3, Cabecalho)
        Dim m4 = Example.Program.Momento("1920", 2019, 4, Cabecalho)

        ' moment 1 is the start of the year: classes, no grades
        Assert.Empty(Avaliacoes(Aluno(m1, "Eva Martins")))
        Assert.Empty(Avaliacoes(Aluno(m1, "Iris Frade")))
        ' one justified and one unjustified absence in each period; professional and recurrent:
        ' unjustified in periods 1 and 3, justified in period 2
        Assert.Equal({"P2:103=4 fj1 fi1"}, Avaliacoes(Aluno(m3, "Eva Martins")))
        Assert.Equal({"P2:301=13 fj1 fi0"}, Avaliacoes(Aluno(m3, "Iris Frade")))
        Assert.Equal({"P2:302=13 fj1 fi0"}, Avaliacoes(Aluno(m3, "Lara Simoes")))
        ' the module of the vocational class, graded in period 1, is in moment 2 only
        Assert.Equal({"P2:111=4 fj1 fi1"}, Avaliacoes(Aluno(m3, "Zeca Mota")))
        ' moment 4: period 3, the exam, and the final with the year's absences
        Assert.Equal({"P3:105=4 fj1 fi1", "EX:105=110 fj0 fi0", "FN:105=4 fj3 fi3"}, Avaliacoes(Aluno(m4, "Marta Cunha")))
        Assert.Equal({"P3:301=14 fj0 fi1", "EX:301= fj0 fi0", "FN:301=15 fj1 fi2"}, Avaliacoes(Aluno(m4, "Iris Frade")))
    End Sub

    <Fact>
    Public Sub AnEnrolmentCountsFromTheMomentWhoseWindowHoldsItsDate()
        ' a basic enrolment, a home-schooled registration and an EFA class, all of 7 October 2019:
        ' after moment 1's date (13 September), before moment 2's (2 January)
        EscolaExemplo(
            ("ident", "INSERT INTO IdentAluno (Pk_IdentAluno, NumeroProcesso, Nome, Sexo, Nascimento, Id_TipoDocIdent, OutroDocIdent) VALUES
                         (20040, 20040, 'Tarde Basico', 'F', '2009-01-01 00:00:00', 5, '300000400ZZ0'),
                         (20041, 20041, 'Tarde Domestico', 'M', '2009-01-01 00:00:00', 5, '300000410ZZ1');"),
            ("basico", "INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Fk_Nivel, Fk_SituacaoDaMatricula, DataMatricula, ExportaAlunoMISI, IDMatriculaMISI) VALUES
                          (20040, 20040, 20003, 9, 1, '2019-10-07 00:00:00', 1, '2019-20040');
                        INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula) VALUES (20040, 20040, 20003, 1);
                        INSERT INTO M_RegistoDeEnsinoDomestico (Pk_RegistoDeEnsinoDomestico, NumeroDeProcesso, AnoLetivo, Tipo, Fk_Nivel, DataInscricao, ExportarParaMisi) VALUES
                          (20041, 20041, 2019, 'EnsinoDomestico', 6, '2019-10-07 00:00:00', 1);"),
            ("efa", "INSERT INTO M_Turma (Pk_Turma, Designacao, Fk_Modalidade, Inicio, Fim, Fk_ProfessorDirectorTurma) VALUES (20002, 'EFA-TARDE', 20001, '2019-10-07 00:00:00', '2020-07-10 00:00:00', 20004);
                     INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Data) VALUES (20038, 20037, 20002, '2019-10-07 00:00:00');"))

        Dim m1 = Example.Program.Momento("1920", 2019, 1, Cabecalho)
        Dim m2 = Example.Program.Momento("1920", 2019, 2, Cabecalho)

        Assert.DoesNotContain("Tarde Basico", Nomes(m1))
        Assert.DoesNotContain("Tarde Domestico", Nomes(m1))
        Assert.DoesNotContain("EFA_EFA-TARDE", Turmas(m1))
        Assert.Contains("EFA_EFA-B3", Turmas(m1))
        Assert.Equal("9_5A", Aluno(m2, "Tarde Basico").Descendants("Turma_ID").Single().Value)
        Assert.Contains("Tarde Domestico", Nomes(m2))
        Assert.Contains("EFA_EFA-TARDE", Turmas(m2))
    End Sub

    <Fact>
    Public Sub AGroupedClassIsExportedAsItsPrincipalWithBothClassesTeachers()
        EscolaExemplo()

        Dim xml = Example.Program.Momento("1920", 2019, 2, Cabecalho)

        Dim turmas = xml.Descendants("Turmas").Elements("Turma").ToList()
        Assert.DoesNotContain(turmas, Function(t) t.Element("ID_Turma").Value = "11_7B")
        Dim t7A = turmas.Single(Function(t) t.Element("ID_Turma").Value = "11_7A")
        Assert.Equal({"241000002", "241000003"}, t7A.Descendants("ID_Professor").Select(Function(p) p.Value).ToArray())
        ' a student of 7B is enrolled in the principal class, with 7B's own grade
        Dim ines = Aluno(xml, "Ines Rocha")
        Assert.Equal("11_7A", ines.Descendants("Turma_ID").Single().Value)
        Assert.Equal({"P1:104=3 fj1 fi1"}, Avaliacoes(ines))
    End Sub

    <Fact>
    Public Sub EachKindOfEnrolmentHasItsEducationLevel()
        EscolaExemplo()

        Dim xml = Example.Program.Momento("1920", 2019, 0, Cabecalho)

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
        Assert.Equal("Basico IndividualEB CicloEB=1 AnoEB=4", nivel("Paulo Viana"))
        Assert.Equal("Secundario Domestico Ano=10", nivel("Rita Falcao"))
        Assert.Equal("Secundario Profissional Ano=1 Curso=5123", nivel("Iris Frade"))
        ' the recurrent regime comes from the enrolment lines' situations: 6 (cumprimento) gives 1
        Assert.Equal("Secundario Recorrente Ano=11 Rec_Curso=62 RegimeFrequencia=1", nivel("Lara Simoes"))
        Assert.Equal("Secundario Recorrente Ano=11 Rec_Curso=62 RegimeFrequencia=0", nivel("Mario Toste"))
        Assert.Equal("Secundario DL357 Modalidade=2", nivel("Hélio Vale"))
        ' Fabio Lima is both enrolled (11th year) and registered for individual teaching: the
        ' registration replaces the enrolment
        Dim fabio = xml.Element("Alunos").Elements("Aluno").Where(Function(a) a.Element("Identificacao").Element("Nome").Value = "Fabio Lima").
            Select(Function(a) String.Join(" ", a.Element("InformacaoEscolar").Element("EnsinoMatricula").Descendants().Select(Function(x) x.Name.LocalName))).ToArray()
        Assert.Equal({"Secundario Individual Ano"}, fabio)
    End Sub

    <Fact>
    Public Sub AStudentWithoutAnEducationLevelStopsMomentAndIsLeftOutOfMomentZero()
        ' one enrolment at level 17, which no loader of education levels reads
        School.Open(
            ("ident", "INSERT INTO Escola (Pk_Escola, CodigoEscola) VALUES (1, '100377');
                       INSERT INTO EscolasAgrupamento (Pk_EscolaAgrupamento, CodigoEscolaMISI) VALUES (1, '100377');
                       INSERT INTO AnoLectivo (Pk_AnoLectivo, Ano, P1DataInicio, P1DataFim, P2DataInicio, P2DataFim, P3DataInicio, P3DataFim) VALUES
                         (1, 2019, '2019-09-13 00:00:00', '2019-12-15 00:00:00', '2020-01-03 00:00:00', '2020-03-22 00:00:00', '2020-04-08 00:00:00', '2020-06-14 00:00:00');
                       INSERT INTO IdentAluno (Pk_IdentAluno, NumeroProcesso, Nome, Id_TipoDocIdent, OutroDocIdent) VALUES (7, 7, 'Rui Sem Nivel', 3, 'P123456');
                       INSERT INTO EncarregadoEducacao (Pk_EncarregadoEducacao, Tipo, Nome, IdTipoDoc, DocIdent, Sexo, Nif) VALUES (8, 1, 'Ana Sem Nivel', 5, '123456780ZZ1', 'F', '210000008');"),
            ("basico", "INSERT INTO M_Turma (Pk_Turma, Fk_Ano, Fk_Escola, Designacao, AnoLectivo) VALUES (1, 11, 1, '7A', 2019);
                        INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Fk_Nivel, Fk_SituacaoDaMatricula, Fk_EncarregadoEducacao, DataMatricula, ExportaAlunoMISI) VALUES (1, 7, 1, 17, 1, 8, '2019-07-10 00:00:00', 1);
                        INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma, Fk_MatrizCurricular) VALUES (1, 1, 1);
                        INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES (1, 1);
                        INSERT INTO M_DisciplinaTurmaMISI (Fk_Turma, Fk_MatrizCurricular, CodigoMISI, ExportarParaMISI, AppItem) VALUES (1, 1, 104, 1, 2);
                        INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula) VALUES (1, 1, 1, 1);"))

        Dim erro = Assert.ThrowsAny(Of Exception)(Function() Example.Program.Momento("1920", 2019, 1, Cabecalho))
        Assert.Equal("P123456 - Rui Sem Nivel nivel de ensino não identificado", erro.Message)

        Dim zero = Example.Program.Momento("1920", 2019, 0, Cabecalho)
        Assert.Empty(zero.Element("Alunos").Elements("Aluno"))
    End Sub

End Class
