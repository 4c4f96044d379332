' Checks that CrossPlatformValidator.BuildStucture, run over four seeded databases after the
' export settings are set, assigns each student one application in SharedVars.alunosPorAplicacao.
' Students 1 to 6 get competing enrolments, so each assertion tests one rule: the latest enrolment
' date wins, enrolments after the export date don't count, and a student with no exportable
' enrolment gets no entry.
Imports InovarMais.Core.Shared

Public Class CrossPlatformValidatorTests

    <Fact>
    Public Sub EachStudentGoesToTheApplicationOfHisLatestEnrolmentUpToTheExportDate()
        ' Each tuple names a database and the SQL that seeds it. Student ids are shared across
        ' databases: student 1 is enrolled in basic and recurrent, students 2 to 5 in basic and
        ' professional, and student 6 in EFA and recurrent.
        School.Open(
            ("basico", "INSERT INTO M_Turma (Pk_Turma, AnoLectivo) VALUES (1, 2024);
                        INSERT INTO M_Matricula (Fk_Aluno, Fk_Turma, DataMatricula, ExportaAlunoMISI) VALUES
                          (1, 1, '2024-09-10 00:00:00', 1), (2, 1, '2024-09-10 00:00:00', 1), (3, 1, '2024-09-20 00:00:00', 1),
                          (4, 1, '2024-09-10 00:00:00', 1), (5, 1, '2024-09-10 00:00:00', 0);"),
            ("profissional", "INSERT INTO M_Turma (Pk_Turma, AnoLectivo, ExportarTurmaParaMISI) VALUES (1, 2024, 1);
                        INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma) VALUES (1, 1);
                        INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES (1, 1);
                        INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, DataMatricula, ExportarMISI) VALUES
                          (1, 2, '2024-09-15 00:00:00', 1), (2, 3, '2024-09-15 00:00:00', 1), (3, 4, '2024-10-15 00:00:00', 1), (4, 5, '2024-09-15 00:00:00', 1);
                        INSERT INTO M_LinhaMatricula (Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula) VALUES (1, 1, 1), (2, 1, 1), (3, 1, 1), (4, 1, 5);"),
            ("efa", "INSERT INTO M_Turma (Pk_Turma) VALUES (1);
                     INSERT INTO M_Matricula (Fk_Aluno, Fk_Turma, Data) VALUES (6, 1, '2024-09-01 00:00:00');"),
            ("recorrente", "INSERT INTO M_Turma (Pk_Turma, AnoLectivo, ExportarMISI) VALUES (1, 2024, 1);
                        INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma) VALUES (1, 1);
                        INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES (1, 1);
                        INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, DataMatricula, ExportarAlunoMISI) VALUES (1, 1, '2024-09-01 00:00:00', 1), (2, 6, '2024-09-05 00:00:00', 1);
                        INSERT INTO M_LinhaMatricula (Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula) VALUES (1, 1, 1), (2, 1, 1);"))
        ' These shared settings must be in place before BuildStucture runs. With the export date
        ' at 30/09/2024, student 4's professional enrolment of 15/10 is left out, while every
        ' other enrolment (dated up to 20/09) still counts.
        SharedVars.AnoExportar = 2024
        SharedVars.DataExportacao = New Date(2024, 9, 30)
        SharedVars.ExportProfissional = True
        SharedVars.ExportEFA = True
        SharedVars.ExportRecorrente = True

        CrossPlatformValidator.BuildStucture()

        ' Keyed by student id (Fk_Aluno), holding the AppItem chosen for that student.
        Dim map = SharedVars.alunosPorAplicacao
        Assert.Equal(AppItem.Acesso, map(1))        ' basic 10/09 is later than recurrent 01/09
        Assert.Equal(AppItem.App_Profissional, map(2)) ' professional 15/09 is later than basic 10/09
        Assert.Equal(AppItem.Acesso, map(3))        ' basic 20/09 is later than professional 15/09
        Assert.Equal(AppItem.Acesso, map(4))        ' the professional enrolment of 15/10 is after the export date
        Assert.False(map.ContainsKey(5))            ' not exported in basic, and a cancelled professional line
        Assert.Equal(AppItem.App_Recorrente, map(6)) ' recurrent 05/09 is later than EFA 01/09
    End Sub

End Class
