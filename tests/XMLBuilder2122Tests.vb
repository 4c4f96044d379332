' XMLBuilder2122 (format "2122", school year 2021) called as the example calls it, on the small school
' of tests/data/2122: a 10th-year class, 7A and 7B grouped for the ministry, a home-schooled, a
' Decree-Law 357, a professional and a recurrent student. Periods: 13-09-2021..15-12-2021,
' 03-01-2022..22-03-2022, 08-04-2022..14-06-2022.
Public Class XMLBuilder2122Tests

    ''' <summary>
    ''' Options in the command-line form passed to Momento and Domestico. The two flags let
    ''' professional and recurrent students into the export (the last part of the first test drops
    ''' them). The value pairs come back in the Extraccao header.
    ''' </summary>
    Private Shared ReadOnly Opcoes As String() = {"--profissional", "--recorrente", "--responsavel", "Rui Costa", "--email", "rui@escola.pt",
                                                  "--telefone", "253000000", "--fax", "253000001", "--versao", "2.1"}

    ''' <summary>A copy of student 30011 (Luis Moura) under another key, name and document, enrolled on the
    ''' given date in the given class (30004 7A, 30006 10CT) with the given level, its grades 15/16/17
    ''' and no absences.</summary>
    Private Shared Function OutroAluno(pk As Integer, nome As String, data As String, turma As Integer, nivel As Integer) As (String, String)()
        ' Returns two (database, script) pairs. Each copies the matching row of student 30011 into
        ' a temp table c, rewrites its keys, and inserts it back. For OutroAluno(30040, "Rita
        ' Tardia", "2021-10-01", 30006, 14), the keys are IdentAluno 30040, Matricula 30040 and
        ' LinhaMatricula 30040, with DataMatricula '2021-10-01 00:00:00'. Fk_OfertaTurno reuses
        ' the class key, so the data needs a shift offer with the same key as the class. The
        ' copied line carries grades 15, 16 and 17 for periods 1 to 3.
        Return {("ident", $"CREATE TEMP TABLE c AS SELECT * FROM IdentAluno WHERE Pk_IdentAluno = 30011;
                 UPDATE c SET Pk_IdentAluno = {pk}, NumeroProcesso = {pk}, Nome = '{nome}', OutroDocIdent = '3100{pk}0ZZ1';
                 INSERT INTO IdentAluno SELECT * FROM c;"),
                ("basico", $"CREATE TEMP TABLE c AS SELECT * FROM M_Matricula WHERE Pk_Matricula = 30011;
                 UPDATE c SET Pk_Matricula = {pk}, Fk_Aluno = {pk}, DataMatricula = '{data} 00:00:00', Fk_Turma = {turma}, Fk_Nivel = {nivel};
                 INSERT INTO M_Matricula SELECT * FROM c;
                 INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula, MelhoriaSecundario) VALUES ({pk}, {pk}, {turma}, 1, 0);
                 INSERT INTO M_LinhaMatriculaNota (Pk_LinhaMatriculaNota, Fk_LinhaMatricula, Nota1P, Nota2P, Nota3P) VALUES ({pk}, {pk}, 15, 16, 17);")}
    End Function

    ''' <summary>
    ''' Opens the test school from the five scripts in data/2122 under the output folder. Any extra
    ''' scripts go after them, so an extra UPDATE, DELETE or INSERT meets the base rows already
    ''' loaded. Each test calls this before it exports anything.
    ''' </summary>
    Private Shared Sub AbreEscola(ParamArray extra As (Db As String, Sql As String)())
        Dim pasta = Path.Combine(AppContext.BaseDirectory, "data", "2122")
        ' Select is lazy, so the files are read only when ToArray runs on the next line, in the
        ' order of this array.
        Dim scripts = {"basico", "ident", "misi", "profissional", "recorrente"}.Select(Function(db) (db, File.ReadAllText(Path.Combine(pasta, db & ".sql"))))
        School.Open(scripts.Concat(extra).ToArray())
    End Sub

    ''' <summary>
    ''' Student names in the order the export lists them. If Alunos is absent, Element returns
    ''' Nothing and the call throws NullReferenceException.
    ''' </summary>
    Private Shared Function Nomes(x As XElement) As String()
        Return x.Element("Alunos").Elements("Aluno").Select(Function(a) a.Element("Identificacao").Element("Nome").Value).ToArray()
    End Function

    ''' <summary>The kind of enrolment: RegularEB, RegularCH, Profissional, DL357, ...</summary>
    Private Shared Function Nivel(a As XElement) As String
        ' Both Single calls require exactly one EnsinoMatricula and exactly one child under it,
        ' such as Basico or Secundario. The name of that child's first child is the kind. For
        ' Basico/RegularEB/CicloEB, the result is "RegularEB".
        Return a.Descendants("EnsinoMatricula").Single().Elements().Single().Elements().First().Name.LocalName
    End Function

    ''' <summary>"TipoAval Disciplina Classificacao FaltasJustificadas/FaltasInjustificadas" per grade.</summary>
    Private Shared Function Avaliacoes(a As XElement) As String()
        ' Flattens every Classificacoes of every AvaliacaoDesc into one string each. "P1 105 3
        ' 1/1" means period P1, discipline 105, grade 3, one justified and one unjustified
        ' absence. An empty Classificacao leaves two spaces, as in "EX 105  0/0".
        Return a.Descendants("AvaliacaoDesc").SelectMany(Function(d) d.Elements("Classificacoes").Select(
            Function(c) $"{d.Element("TipoAval").Value} {c.Element("Disciplina").Value} {c.Element("Classificacao").Value} {c.Element("FaltasJustificadas").Value}/{c.Element("FaltasInjustificadas").Value}")).ToArray()
    End Function

    <Fact>
    Public Sub MomentoZeroPrintsTheHeaderAndEachEnrolledStudentWithTheLevelOfItsKind()
        AbreEscola()

        ' Moment 0, with school year 2021 printed as "2021/2022".
        Dim x = Example.Program.Momento("2122", 2021, 0, Opcoes)

        Assert.Equal("2021/2022", x.Element("AnoEscolar").Value)
        Assert.Equal("0", x.Element("Momento").Value)
        Dim ext = x.Element("Extraccao")
        ' The five values must come back in the order of the five element names, because the
        ' sequences are compared item by item.
        Assert.Equal({"Rui Costa", "rui@escola.pt", "253000000", "253000001", "2.1"},
                     {"NomeResponsavelPreenchimento", "EmailResponsavel", "TelefoneResponsavel", "FaxResponsavel", "Software_versao"}.Select(Function(n) ext.Element(n).Value))
        ' ToDictionary throws on a repeated name, so this also checks that each student appears
        ' once.
        Dim niveis = x.Element("Alunos").Elements("Aluno").ToDictionary(Function(a) a.Element("Identificacao").Element("Nome").Value, Function(a) Nivel(a))
        Assert.Equal(New Dictionary(Of String, String) From {
            {"Gil Ramos", "RegularEB"}, {"Ines Rocha", "RegularEB"}, {"Luis Moura", "RegularCH"}, {"Dinis Pais", "DomesticoEB"},
            {"Iris Frade", "Profissional"}, {"Lara Simoes", "Recorrente"}, {"Gina Luz", "DL357"}}, niveis)
        Dim luis = Aluno(x, "Luis Moura")
        Assert.Equal("31000011", luis.Element("Identificacao").Element("BI").Value)
        Assert.Equal("2021-07-10", luis.Descendants("SituacaoActual").Single().Attribute("DataAnotacao").Value)

        ' Without their flags, the professional and recurrent students are not exported.
        Dim semFlags = Nomes(Example.Program.Momento("2122", 2021, 0, {}))
        Assert.DoesNotContain("Iris Frade", semFlags)
        Assert.DoesNotContain("Lara Simoes", semFlags)
        ' The Decree-Law 357 student needs no flag.
        Assert.Contains("Gina Luz", semFlags)
    End Sub

    <Fact>
    Public Sub MomentoPrintsTheClassesAndEachStudentWithFamilyContactClassAndThePeriodsGrades()
        AbreEscola()

        ' Moment 2 carries period 1's grades, which is why the evaluations below are all P1.
        Dim x = Example.Program.Momento("2122", 2021, 2, Opcoes)

        ' Only 7A appears of the grouped pair, and the classes come back in this order.
        Assert.Equal({"11_7A", "14_10CT", "PROF_1_10PROF", "RecSecTec_11_11REC"}, x.Element("Turmas").Elements("Turma").Select(Function(t) t.Element("ID_Turma").Value))
        Dim luis = Aluno(x, "Luis Moura")
        Assert.Equal("aluno11@escola.pt", luis.Element("Contacto").Element("Email").Value)
        Assert.Equal("5131", luis.Element("Filiacao").Element("Mae").Element("Profissao").Value)
        Assert.Equal("EE de Luis Moura", luis.Descendants("DadosEE").Single().Element("Nome").Value)
        Assert.Equal("100377", luis.Element("InformacaoEscolar").Element("Escola").Value)
        Assert.Equal({"14_10CT"}, luis.Descendants("Turma_ID").Select(Function(t) t.Value))
        Assert.Equal({"P1 105 3 1/1"}, Avaliacoes(luis))
        Assert.Equal({"P1 301 12 0/1"}, Avaliacoes(Aluno(x, "Iris Frade")))
        Assert.Equal({"P1 302 12 0/1"}, Avaliacoes(Aluno(x, "Lara Simoes")))
        Assert.Equal("DL357", Nivel(Aluno(x, "Gina Luz")))
        Assert.Equal("DomesticoEB", Nivel(Aluno(x, "Dinis Pais")))
        Assert.Equal({"P1 201 12 0/0"}, Avaliacoes(Aluno(x, "Gina Luz")))
    End Sub

    <Fact>
    Public Sub DomesticoPrintsOneElementPerHomeSchooledStudentAndTheDocumentNumbers()
        AbreEscola()

        ' Domestico returns a pair: Item1 holds the student elements and Item2 their document
        ' numbers.
        Dim r = Example.Program.Domestico("2122", 2021, 1, Opcoes)

        Dim a = r.Item1.Single()
        Assert.Equal("Dinis Pais", a.Element("Identificacao").Element("Nome").Value)
        Assert.Equal("DomesticoEB", Nivel(a))
        Assert.Equal("EE de Dinis Pais", a.Descendants("DadosEE").Single().Element("Nome").Value)
        Assert.Equal({"31000027"}, r.Item2)
    End Sub

    <Fact>
    Public Sub AGuardianWhoIsTheFatherIsPrintedAsTheFatherWithTheirOwnData()
        ' Every guardian gets Tipo 30001. Both exports must then give Parentesco 1 while DadosEE
        ' keeps the guardian's own name.
        AbreEscola(("ident", "UPDATE EncarregadoEducacao SET Tipo = 30001;"))

        Dim ee = Aluno(Example.Program.Momento("2122", 2021, 2, Opcoes), "Luis Moura").Descendants("EncarregadoEducacao").Single()
        Assert.Equal("1", ee.Element("Parentesco").Value)
        Assert.Equal("EE de Luis Moura", ee.Element("DadosEE").Element("Nome").Value)

        ee = Example.Program.Domestico("2122", 2021, 1, Opcoes).Item1.Single().Descendants("EncarregadoEducacao").Single()
        Assert.Equal("1", ee.Element("Parentesco").Value)
        Assert.Equal("EE de Dinis Pais", ee.Element("DadosEE").Element("Nome").Value)
    End Sub

    <Fact>
    Public Sub EachMomentTakesTheEnrolmentsUpToItsDateAndTheGradesAndAbsencesOfItsPeriod()
        ' Rita enrols after moment 1's date (the first day of period 1); Luis misses two more
        ' classes in period 2.
        AbreEscola(OutroAluno(30040, "Rita Tardia", "2021-10-01", 30006, 14).Concat({
            ("basico", "INSERT INTO M_MatriculaFalta (Pk_MatriculaFalta, Fk_LinhaMatricula, Fk_TipoFalta, DataFalta) VALUES
                        (39001, 30011, 1, '2022-03-01 00:00:00'), (39002, 30011, 1, '2022-03-02 00:00:00');")}).ToArray())

        ' Trace: Rita's date, 2021-10-01, is after 13-09-2021, so she is missing at moment 1 and
        ' present at moment 2. Both added absences fall in period 2 (03-01-2022..22-03-2022), so
        ' Luis's P2 unjustified count reads 3.
        Dim m1 = Example.Program.Momento("2122", 2021, 1, Opcoes)
        Dim m2 = Example.Program.Momento("2122", 2021, 2, Opcoes)
        Dim m3 = Example.Program.Momento("2122", 2021, 3, Opcoes)
        Dim m4 = Example.Program.Momento("2122", 2021, 4, Opcoes)

        Assert.DoesNotContain("Rita Tardia", Nomes(m1))
        ' Moment 1 has no period to report yet, so there are no grades.
        Assert.Empty(Avaliacoes(Aluno(m1, "Luis Moura")))
        Assert.Equal({"P1 105 15 0/0"}, Avaliacoes(Aluno(m2, "Rita Tardia")))
        Assert.Equal({"P1 105 3 1/1"}, Avaliacoes(Aluno(m2, "Luis Moura")))
        Assert.Equal({"P2 105 4 1/3"}, Avaliacoes(Aluno(m3, "Luis Moura")))
        ' EX has an empty grade. FN adds the three periods: justified 1+1+1=3, unjustified
        ' 1+3+1=5.
        Assert.Equal({"P3 105 4 1/1", "EX 105  0/0", "FN 105 4 3/5"}, Avaliacoes(Aluno(m4, "Luis Moura")))
        Assert.Equal({"P2 301 13 1/0"}, Avaliacoes(Aluno(m3, "Iris Frade")))
        Assert.Equal({"P3 302 14 0/1", "EX 302  0/0", "FN 302 15 1/2"}, Avaliacoes(Aluno(m4, "Lara Simoes")))
    End Sub

    <Fact>
    Public Sub ClassesGroupedForTheMinistryAreExportedAsTheirPrincipalClass()
        AbreEscola()
        Dim agrupadas = Example.Program.Momento("2122", 2021, 2, Opcoes)
        ' Deleting every grouping row makes 7A and 7B export as separate classes.
        AbreEscola(("basico", "DELETE FROM M_TurmaAgrupadaParaMISI;"))
        Dim separadas = Example.Program.Momento("2122", 2021, 2, Opcoes)

        ' Keeps only the classes whose ID starts with "11_" and maps each to its teacher IDs,
        ' joined with spaces in document order.
        Dim turmas = Function(x As XElement) x.Element("Turmas").Elements("Turma").Where(Function(t) t.Element("ID_Turma").Value.StartsWith("11_")).ToDictionary(
            Function(t) t.Element("ID_Turma").Value, Function(t) String.Join(" ", t.Descendants("ID_Professor").Select(Function(p) p.Value)))
        ' Grouped, the principal class 7A carries the teachers of both classes.
        Assert.Equal(New Dictionary(Of String, String) From {{"11_7A", "241000002 241000003"}}, turmas(agrupadas))
        Assert.Equal({"11_7A"}, Aluno(agrupadas, "Ines Rocha").Descendants("Turma_ID").Select(Function(t) t.Value))
        Assert.Equal(New Dictionary(Of String, String) From {{"11_7A", "241000002"}, {"11_7B", "241000003"}}, turmas(separadas))
        ' Separated, the 7B student goes back to 11_7B.
        Assert.Equal({"11_7B"}, Aluno(separadas, "Ines Rocha").Descendants("Turma_ID").Select(Function(t) t.Value))
    End Sub

    <Fact>
    Public Sub AStudentWithoutALevelStopsMomentoWithItsNameAndIsLeftOutOfMomentZero()
        ' Level 99 in a 7th-year class is none that the Niveis loader reads.
        AbreEscola(OutroAluno(30041, "Rui Semnivel", "2021-07-10", 30004, 99))

        ' ThrowsAny accepts any exception type, so only the message pins the failure down. The
        ' message is the identifier, " - ", the name, and the fixed text.
        Dim e = Assert.ThrowsAny(Of Exception)(Function() Example.Program.Momento("2122", 2021, 2, Opcoes))
        Assert.Equal("310030041 - Rui Semnivel nivel de ensino não identificado", e.Message)

        ' Moment 0 leaves the student out instead of throwing.
        Dim zero = Nomes(Example.Program.Momento("2122", 2021, 0, Opcoes))
        Assert.DoesNotContain("Rui Semnivel", zero)
        Assert.Contains("Luis Moura", zero)
    End Sub

End Class
