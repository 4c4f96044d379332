''' <summary>XMLBuilder (the base format, school year 2018) through the example's entry point: on the
''' sample school's base rows (stubs/EscolaExemplo/*.base.sql) for each job and rule, and on a small
''' school of its own for the error path of a student without an education level.</summary>
Public Class XMLBuilderTests

    ''' <summary>
    ''' Unlike the 2425 options these also pass --efa, and the base sample's moment-0 count includes
    ''' 2 EFA enrolments.
    ''' </summary>
    Private Shared ReadOnly Opcoes As String() = {"--profissional", "--efa", "--recorrente", "--versao", "3.1", "--responsavel", "Ana Silva",
        "--email", "ana@escola.pt", "--telefone", "222333444", "--fax", "222333445"}

    ''' <summary>A fresh copy of the sample school: the school row and the base rows.</summary>
    Private Shared Sub EscolaExemplo()
        ' No extra rows are added here; tests that need changes call School.OpenSample with pairs
        ' themselves.
        School.OpenSample("base")
    End Sub

    Private Shared Function Momento(n As Integer) As XElement
        ' Every base test uses format "base" and school year 2018, changing only the moment
        ' number.
        Return Example.Program.Momento("base", 2018, n, Opcoes)
    End Function

    Private Shared Function Alunos(xml As XElement) As IEnumerable(Of XElement)
        Return xml.Element("Alunos").Elements("Aluno")
    End Function

    ''' <summary>"Basico RegularEB CicloEB=2 AnoEB=5": the education level of the student.</summary>
    Private Shared Function Nivel(aluno As XElement) As String
        ' This is the same walk as in the 2425 tests: depth first, elements with children by name
        ' only, leaves as name=value.
        Return String.Join(" ", aluno.Element("InformacaoEscolar").Element("EnsinoMatricula").Descendants().
            Select(Function(e) If(e.HasElements, e.Name.LocalName, e.Name.LocalName & "=" & e.Value)))
    End Function

    Private Shared Function TurmasDoAluno(aluno As XElement) As String()
        ' Every Turma_ID under the student is returned, so a student listed under two classes
        ' would give two entries; the grouped-class tests expect exactly one.
        Return aluno.Descendants("Turma_ID").Select(Function(t) t.Value).ToArray()
    End Function

    <Fact>
    Public Sub MomentoZeroPrintsTheHeaderAndEachEnrolledStudent()
        EscolaExemplo()

        Dim xml = Momento(0)

        Dim e = xml.Element("Extraccao")
        Assert.Equal({"Ana Silva", "ana@escola.pt", "222333444", "222333445", "3.1"},
                     {e.Element("NomeResponsavelPreenchimento").Value, e.Element("EmailResponsavel").Value, e.Element("TelefoneResponsavel").Value,
                      e.Element("FaxResponsavel").Value, e.Element("Software_versao").Value})
        ' School year 2018 is printed as "2018/2019".
        Assert.Equal({"100377", "2018/2019", "0"}, {xml.Element("Codigo_Agrup").Value, xml.Element("AnoEscolar").Value, xml.Element("Momento").Value})
        ' 24 basic and secondary enrolments, 2 home-schooled, 2 professional, 2 recurrent, 2 EFA,
        ' 2 Decree-Law 357; the enrolment of 15 October is not there yet
        Assert.Equal(34, Alunos(xml).Count())
        Dim id = Aluno(xml, "Ana Sousa").Element("Identificacao")
        ' DigitosControlo is an attribute of BI, not a separate element.
        Assert.Equal({"13000001", "9", "2014-02-02", "F"}, {id.Element("BI").Value, id.Element("BI").Attribute("DigitosControlo").Value,
                                                          id.Element("DataNascimento").Value, id.Element("Sexo").Value})
        Assert.Equal("Secundario Profissional Ano=1 Curso=5481", Nivel(Aluno(xml, "Duarte Silva")))
        Assert.Equal("Secundario Recorrente Ano=10 Rec_Curso=19 RegimeFrequencia=2", Nivel(Aluno(xml, "Glória Leite")))
        Assert.Equal("Basico EFAEB TipoEFA=3 Curso=762", Nivel(Aluno(xml, "Henrique Brito")))
        ' In this format the DL357 Modalidade is 10001, not one of the small values seen in the
        ' 2425 sample.
        Assert.Equal("Secundario DL357 Modalidade=10001", Nivel(Aluno(xml, "Jorge Sampaio")))
        ' SituacaoActual sits directly under InformacaoEscolar, so Element finds it without a
        ' Descendants search.
        Assert.Equal("2018-08-20", Aluno(xml, "Isabel Reis").Element("InformacaoEscolar").Element("SituacaoActual").Attribute("DataAnotacao").Value)
    End Sub

    <Fact>
    Public Sub MomentoPrintsTheClassesAndTheStudentsWithThatPeriodsGradesAndAbsences()
        EscolaExemplo()

        Dim xml = Momento(2)

        Assert.Equal("2", xml.Element("Momento").Value)
        ' The classes are asserted in document order, unlike the 2425 test which sorts them first,
        ' so a change in class order fails here.
        Assert.Equal({"1_PE1", "8_4A", "9_5A", "11_7A", "10_6M", "21_CEF2", "10_PIEF", "52_VOC3", "14_10A", "14_10AV", "44_CEF6", "58_VOCS",
                      "PROF_1_TGPSI", "RecSecCH_10_REC10", "EFA_EFA-B3"},
                     xml.Element("Turmas").Elements("Turma").Select(Function(t) t.Element("ID_Turma").Value).ToArray())
        Dim cinco = xml.Element("Turmas").Elements("Turma").Single(Function(t) t.Element("ID_Turma").Value = "9_5A")
        Assert.Equal("201000028", cinco.Element("DT_ou_PT").Value)
        ' NrTempos is an attribute on ID_Professor: 5 for subject 91 and 4 for 92.
        Assert.Equal({"91:201000028:5", "92:201000036:4"}, cinco.Elements("Professor").Select(Function(p) p.Element("Disciplina").Value & ":" &
            p.Element("ID_Professor").Value & ":" & p.Element("ID_Professor").Attribute("NrTempos").Value).ToArray())

        Dim eva = Aluno(xml, "Eva Matos")
        Assert.Equal("Rua 5, n.º 5", eva.Element("Contacto").Element("Residencia").Element("Morada").Value)
        Assert.Equal("223000005", eva.Element("Contacto").Element("Telefone").Value)
        Assert.Equal({"BR", "5223"}, {eva.Element("Filiacao").Element("Mae").Element("Nacionalidade").Value, eva.Element("Filiacao").Element("Mae").Element("Profissao").Value})
        ' Escola is 343500, a different code from the header's Codigo_Agrup of 100377.
        Assert.Equal({"343500", "1"}, {eva.Element("InformacaoEscolar").Element("Escola").Value, eva.Element("InformacaoEscolar").Element("NumeroMatriculas").Value})
        Assert.Equal({"P1:91=3 fj1 fi1,92=4 fj1 fi1"}, Avaliacoes(eva))
        Assert.Equal("4", Aluno(xml, "Carla Nunes").Descendants("EncarregadoEducacao").Single().Element("Parentesco").Value)

        Assert.Equal({"PROF_1_TGPSI"}, TurmasDoAluno(Aluno(xml, "Duarte Silva")))
        Assert.Equal({"P1:6101=12 fj1 fi0,6102=13 fj1 fi0"}, Avaliacoes(Aluno(xml, "Duarte Silva")))
        Assert.Equal({"P1:7101=10 fj1 fi0,7102=11 fj1 fi0"}, Avaliacoes(Aluno(xml, "Fábio Soares")))
        ' EFA grades can be letters. 8102 has no grade yet at moment 2, and it is printed empty
        ' rather than left out.
        Assert.Equal({"P1:8101=C fj0 fi0,8102= fj0 fi0"}, Avaliacoes(Aluno(xml, "Henrique Brito")))
        Assert.Equal("Secundario DL357 Modalidade=10001", Nivel(Aluno(xml, "Jorge Sampaio")))
        Assert.Equal({"P1:6001=14 fj0 fi0"}, Avaliacoes(Aluno(xml, "Jorge Sampaio")))
    End Sub

    <Fact>
    Public Sub AHomeSchooledStudentWithNoDocumentNumberLeavesTheEnrolledOnesWithNoneInTheExport()
        ' Eva Matos is enrolled and Bernardo Cruz home-schooled, neither with a document number.
        School.OpenSample("base", ("ident", "UPDATE IdentAluno SET OutroDocIdent = NULL WHERE Pk_IdentAluno IN (10005, 10025);"))

        ' Moment 2 must run without throwing even though two students have no document number.
        Dim nomes = Alunos(Momento(2)).Select(Function(a) a.Element("Identificacao").Element("Nome").Value).ToList()

        Assert.Contains("Eva Matos", nomes)
        Assert.Contains("Bernardo Cruz", nomes)
    End Sub

    <Fact>
    Public Sub TheSocialSupportBracketIsTheLetterThatStandsAlone()
        ' Eva Matos' bracket is written out in full.
        School.OpenSample("base", ("basico", "UPDATE M_Matricula SET EscalaoAse = 'Escalão B' WHERE Pk_Matricula = 10005;"))

        ' Even with 'Escalão B' written out in full, BeneficiarioSASE comes out as "1".
        Assert.Equal("1", Aluno(Momento(2), "Eva Matos").Element("InformacaoEscolar").Element("BeneficiarioSASE").Value)
    End Sub

    <Fact>
    Public Sub EachMomentTakesTheEnrolmentsGradesAndAbsencesOfItsOwnDateWindow()
        EscolaExemplo()
        ' All four moments are built from one opening of the sample.
        Dim m1 = Momento(1)
        Dim m2 = Momento(2)
        Dim m3 = Momento(3)
        Dim m4 = Momento(4)

        ' enrolled on 15 October, after the first moment's date (the start of the 1st period)
        Assert.DoesNotContain(Alunos(m1), Function(a) a.Element("Identificacao").Element("Nome").Value = "Mário Castro")
        ' Mário enrolled after moment 1's date but already has first-period grades at moment 2.
        Assert.Equal({"P1:91=3 fj1 fi1,92=4 fj1 fi1"}, Avaliacoes(Aluno(m2, "Mário Castro")))
        ' moment 1 has no grades; each later one that period's grades and absences, moment 4 also the year's totals
        Assert.Empty(Avaliacoes(Aluno(m1, "Eva Matos")))
        Assert.Equal({"P2:91=4 fj1 fi2,92=4 fj1 fi2"}, Avaliacoes(Aluno(m3, "Eva Matos")))
        ' FN absences are the sum of the three periods: P1 fj1 fi1 + P2 fj1 fi2 + P3 fj1 fi3 = fj3
        ' fi6 on each subject.
        Assert.Equal({"P3:91=4 fj1 fi3,92=5 fj1 fi3", "EX:91= fj0 fi0,92= fj0 fi0", "FN:91=4 fj3 fi6,92=5 fj3 fi6"}, Avaliacoes(Aluno(m4, "Eva Matos")))
        ' 6001 has an exam of 135 and an FN of 15, one above the third-period 14. 6002 has no
        ' exam, so its FN of 16 equals P3.
        Assert.Equal({"P3:6001=14 fj1 fi3,6002=16 fj1 fi3", "EX:6001=135 fj0 fi0,6002= fj0 fi0", "FN:6001=15 fj3 fi6,6002=16 fj3 fi6"}, Avaliacoes(Aluno(m4, "Sara Fonseca")))
        Assert.Equal({"P2:6101=14 fj1 fi1,6102=15 fj1 fi1"}, Avaliacoes(Aluno(m3, "Duarte Silva")))
        Assert.Equal({"P3:7101=13 fj1 fi2,7102=14 fj1 fi2", "EX:7101= fj0 fi0,7102= fj0 fi0", "FN:7101=14 fj3 fi3,7102=15 fj3 fi3"}, Avaliacoes(Aluno(m4, "Fábio Soares")))
        ' the home-schooled student's classes and exams are read at moment 4 only
        Assert.Empty(Avaliacoes(Aluno(m3, "Bernardo Cruz")))
        ' At moment 4 the home-schooled student has letter grades in P3, exam points in EX (72 and
        ' 55), FN grades of 4 and 3, and zero absences throughout.
        Assert.Equal({"P3:22306=B fj0 fi0,46104=B fj0 fi0", "EX:22306=72 fj0 fi0,46104=55 fj0 fi0", "FN:22306=4 fj0 fi0,46104=3 fj0 fi0"}, Avaliacoes(Aluno(m4, "Bernardo Cruz")))
        ' a module assessment counts in the moment whose window holds its date
        Assert.Equal({"P2:6301=15 fj1 fi1"}, Avaliacoes(Aluno(m3, "Alice Tavares")))
        ' an EFA grade counts from the moment its date is reached
        Assert.Equal({"P2:8101=C fj0 fi0,8102=VC fj0 fi0"}, Avaliacoes(Aluno(m3, "Henrique Brito")))
    End Sub

    <Fact>
    Public Sub TheGroupedClassesAreExportedAsTheirMainClass()
        EscolaExemplo()

        Dim xml = Momento(2)

        Dim turmas = xml.Element("Turmas").Elements("Turma").Select(Function(t) t.Element("ID_Turma").Value).ToList()
        Assert.Contains("11_7A", turmas)
        ' 11_7B appears only through 11_7A.
        Assert.DoesNotContain("11_7B", turmas)
        Dim seteA = xml.Element("Turmas").Elements("Turma").Single(Function(t) t.Element("ID_Turma").Value = "11_7A")
        ' 7A's Professor list covers three subjects, in the order 301, 302, 303.
        Assert.Equal({"301", "302", "303"}, seteA.Elements("Professor").Select(Function(p) p.Element("Disciplina").Value).ToArray())
        Assert.Equal({"11_7A"}, TurmasDoAluno(Aluno(xml, "Gabriela Pinto")))
        Assert.Equal({"11_7A"}, TurmasDoAluno(Aluno(xml, "Hugo Faria")))
        ' Hugo has grades in 301 and 303 only, although 7A lists 302 as well.
        Assert.Equal({"P1:301=3 fj1 fi1,303=4 fj1 fi1"}, Avaliacoes(Aluno(xml, "Hugo Faria")))
    End Sub

    <Fact>
    Public Sub EachKindOfEnrolmentGetsItsEducationLevel()
        EscolaExemplo()

        Dim xml = Momento(2)

        Dim esperado As New Dictionary(Of String, String) From {
            {"Ana Sousa", "PreEscolar="},
            {"Carla Nunes", "Basico RegularEB CicloEB=1 AnoEB=4"},
            {"Eva Matos", "Basico RegularEB CicloEB=2 AnoEB=5"},
            {"Hugo Faria", "Basico RegularEB CicloEB=3 AnoEB=7"},
            {"Inês Moura", "Basico ArtisticoEB CicloEB=2 AnoEB=6 Regime=1 Curso=3"},
            {"Leonor Pires", "Basico CEFEB Tipo=2 Curso=762"},
            {"Nuno Teixeira", "Basico PIEFEB CicloEB=2"},
            {"Pedro Vieira", "Basico VocacionalEB CicloEB=3 DuracaoCurso=2 Ano=1"},
            {"Sara Fonseca", "Secundario RegularCH Ano=10 Curso=1"},
            {"Úrsula Neves", "Secundario Artistico Ano=10 Curso=3 Regime=1"},
            {"Xavier Antunes", "Secundario CEF Tipo=6 Curso=811"},
            {"Zita Marques", "Secundario Vocacional DuracaoCurso=2 Ano=1 AreaFormacao=482"},
            {"Bernardo Cruz", "Basico DomesticoEB CicloEB=1 AnoEB=4"},
            {"Catarina Pereira", "Basico DomesticoEB CicloEB=2 AnoEB=6"},
            {"Duarte Silva", "Secundario Profissional Ano=1 Curso=5481"},
            {"Fábio Soares", "Secundario Recorrente Ano=10 Rec_Curso=19 RegimeFrequencia=1"},
            {"Henrique Brito", "Basico EFAEB TipoEFA=3 Curso=762"},
            {"Luísa Couto", "Secundario DL357 Modalidade=10001"}}
        For Each par In esperado
            ' The key is prefixed on both sides so that a failing comparison shows which student
            ' differs.
            Assert.Equal(par.Key & ": " & par.Value, par.Key & ": " & Nivel(Aluno(xml, par.Key)))
        Next
    End Sub

    <Fact>
    Public Sub AStudentWithoutAnEducationLevelStopsMomentoAndIsLeftOutOfMomentoZero()
        ' Two enrolments of 2018: level 6 (2nd year) and level 99, which no kind of enrolment has.
        Dim escola As (Db As String, Sql As String)() = {
            ("ident", "INSERT INTO Escola (Pk_Escola, CodigoEscola) VALUES (1, '100377');
                       INSERT INTO AnoLectivo (Pk_AnoLectivo, Ano, P1DataInicio, P1DataFim, P2DataInicio, P2DataFim, P3DataInicio, P3DataFim) VALUES
                         (1, 2018, '2018-09-17 00:00:00', '2018-12-14 00:00:00', '2019-01-03 00:00:00', '2019-04-05 00:00:00', '2019-04-23 00:00:00', '2019-06-14 00:00:00');
                       INSERT INTO EscolasAgrupamento (Pk_EscolaAgrupamento, CodigoEscolaMISI) VALUES (1, '343500');
                       INSERT INTO IdentAluno (Pk_IdentAluno, Nome, Id_TipoDocIdent, OutroDocIdent) VALUES (1, 'Rui Nivel', 1, '11111111'), (2, 'Sem Nivel', 1, '22222222');"),
            ("basico", "INSERT INTO M_Turma (Pk_Turma, Fk_Ano, Fk_Escola, AnoLectivo) VALUES (1, 6, 1, 2018);
                        INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma, Fk_MatrizCurricular) VALUES (1, 1, 1);
                        INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES (1, 1);
                        INSERT INTO M_DisciplinaTurmaMISI (Pk_DisciplinaTurmaMISI, Fk_Turma, Fk_MatrizCurricular, CodigoMISI, ExportarParaMISI) VALUES (1, 1, 1, 91, 1);
                        INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Fk_Nivel, Fk_SituacaoDaMatricula, DataMatricula, ExportaAlunoMISI) VALUES
                          (1, 1, 1, 6, 1, '2018-07-10 00:00:00', 1), (2, 2, 1, 99, 1, '2018-07-10 00:00:00', 1);
                        INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula) VALUES (1, 1, 1, 1), (2, 2, 1, 1);")}

        ' Open loads only these rows, without the sample.
        School.Open(escola)
        ' Moment 0 lists just the level-6 enrolment; the level-99 one is dropped without an error.
        Assert.Equal({"Rui Nivel"}, Alunos(Momento(0)).Select(Function(a) a.Element("Identificacao").Element("Nome").Value).ToArray())

        ' The same rows are opened again before the failing run.
        School.Open(escola)
        ' Throws requires the exact type Exception, not a subtype.
        Dim erro = Assert.Throws(Of Exception)(Function() Momento(1))
        ' The message starts with the OutroDocIdent 22222222, then the name.
        Assert.Equal("22222222 - Sem Nivel nivel de ensino não identificado", erro.Message)
    End Sub

End Class
