-- Sample school, base format (school year 2018, keys 10000-19999; tests/XMLBuilderTests.vb reads it).
-- One recurrent class (year 10, scientific-humanistic, two subjects) with two students (attendance
-- regimes 1 and 2): grades of the three periods and absences.
INSERT INTO C_Curso (Pk_Curso, Cod_Me, Codigo_Interno) VALUES
  (10001, 19, '200');
INSERT INTO M_Turma (Pk_Turma, Designacao, Fk_Ano, AnoLectivo, ExportarMISI, Fk_ProfessorDirectorTurma) VALUES
  (10001, 'REC10', 14, 2018, 1, 10003);
INSERT INTO C_MatrizCurricular (Pk_MatrizCurricular, Fk_Curso, Fk_Disciplina, CodigoMISI, ParametroMISI) VALUES
  (10001, 10001, 10001, '7101', '1'),
  (10002, 10001, 10002, '7102', '1');
INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma, Fk_Escola, Fk_MatrizCurricular) VALUES
  (10001, 10001, 1, 10001),
  (10002, 10001, 1, 10002);
INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES
  (10001, 10001),
  (10002, 10002);
INSERT INTO M_OfertaProfessor (Pk_OfertaProfessor, Fk_OfertaTurno, Fk_Professor, CargaHoraria) VALUES
  (10001, 10001, 10003, 3),
  (10002, 10002, 10004, 2);
INSERT INTO M_EncarregadoEducacao (Pk_EncarregadoEducacao, Tipo, Nome, IdTipoDoc, DocIdent, DataNascimento, Sexo, Nif, Residencia, Fk_CodigoPostal, Fk_Freguesia, Telefone, Email, Fk_Nacionalidade, Fk_Naturalidade, Fk_FormacaoProfissional, Fk_Profissao, Fk_SituacaoEmprego) VALUES
  (10029, 10002, 'EE de aluno 29', 1, '15000029', '1975-05-05 00:00:00', 'F', '220000029', 'Travessa 29', 10002, 10002, '931000029', 'ee29@exemplo.pt', 10001, 10002, 10002, 10002, 10002),
  (10030, 10002, 'EE de aluno 30', 1, '15000030', '1975-05-05 00:00:00', 'F', '220000030', 'Travessa 30', 10002, 10002, '931000030', 'ee30@exemplo.pt', 10001, 10002, 10002, 10002, 10002);
INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, DataMatricula, EncarregadoEducacao, EscalaoEIniciativas, EscalaoAbonoFamilia, TemComputador, TemInternet, TrabalhadorEstudante, EscalaoAse, Despacho50_2005, AlunoComNEE, ExportarAlunoMISI, Fk_ContratoME, ReduzTurma) VALUES
  (10029, 10029, '2018-07-12 00:00:00', 10029, 'A', 2, 1, 1, 0, 'Escalão A', 0, 0, 1, NULL, NULL),
  (10030, 10030, '2018-07-12 00:00:00', 10030, 'A', 2, 1, 1, 0, 'Escalão A', 0, 0, 1, NULL, NULL);
INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula) VALUES
  (10001, 10029, 10001, 6),
  (10002, 10029, 10002, 6),
  (10003, 10030, 10001, 7),
  (10004, 10030, 10002, 7);
INSERT INTO M_Classificacao (Pk_Classificacao, Fk_Matricula, Fk_OfertaCurricular, Periodo, Nota, DataAvaliacao, NotaFinal, NotaExame) VALUES
  (10001, 10029, 10001, 1, '10', '2018-12-10 00:00:00', NULL, NULL),
  (10002, 10029, 10001, 2, '11', '2019-03-29 00:00:00', NULL, NULL),
  (10003, 10029, 10001, 3, '13', '2019-06-07 00:00:00', '13', '14'),
  (10004, 10029, 10002, 1, '11', '2018-12-10 00:00:00', NULL, NULL),
  (10005, 10029, 10002, 2, '12', '2019-03-29 00:00:00', NULL, NULL),
  (10006, 10029, 10002, 3, '14', '2019-06-07 00:00:00', '14', '15'),
  (10007, 10030, 10001, 1, '10', '2018-12-10 00:00:00', NULL, NULL),
  (10008, 10030, 10001, 2, '11', '2019-03-29 00:00:00', NULL, NULL),
  (10009, 10030, 10001, 3, '13', '2019-06-07 00:00:00', '13', '14'),
  (10010, 10030, 10002, 1, '11', '2018-12-10 00:00:00', NULL, NULL),
  (10011, 10030, 10002, 2, '12', '2019-03-29 00:00:00', NULL, NULL),
  (10012, 10030, 10002, 3, '14', '2019-06-07 00:00:00', '14', '15');
INSERT INTO M_Falta (Pk_Falta, Fk_Matricula, Fk_OfertaCurricular, Data, Justificada) VALUES
  (10001, 10029, 10001, '2018-10-11 00:00:00', 1),
  (10002, 10029, 10001, '2019-02-11 00:00:00', 1),
  (10003, 10029, 10001, '2019-02-12 00:00:00', 0),
  (10004, 10029, 10001, '2019-05-11 00:00:00', 1),
  (10005, 10029, 10001, '2019-05-12 00:00:00', 0),
  (10006, 10029, 10001, '2019-05-13 00:00:00', 0),
  (10007, 10029, 10002, '2018-10-11 00:00:00', 1),
  (10008, 10029, 10002, '2019-02-11 00:00:00', 1),
  (10009, 10029, 10002, '2019-02-12 00:00:00', 0),
  (10010, 10029, 10002, '2019-05-11 00:00:00', 1),
  (10011, 10029, 10002, '2019-05-12 00:00:00', 0),
  (10012, 10029, 10002, '2019-05-13 00:00:00', 0),
  (10013, 10030, 10001, '2018-10-11 00:00:00', 1),
  (10014, 10030, 10001, '2019-02-11 00:00:00', 1),
  (10015, 10030, 10001, '2019-02-12 00:00:00', 0),
  (10016, 10030, 10001, '2019-05-11 00:00:00', 1),
  (10017, 10030, 10001, '2019-05-12 00:00:00', 0),
  (10018, 10030, 10001, '2019-05-13 00:00:00', 0),
  (10019, 10030, 10002, '2018-10-11 00:00:00', 1),
  (10020, 10030, 10002, '2019-02-11 00:00:00', 1),
  (10021, 10030, 10002, '2019-02-12 00:00:00', 0),
  (10022, 10030, 10002, '2019-05-11 00:00:00', 1),
  (10023, 10030, 10002, '2019-05-12 00:00:00', 0),
  (10024, 10030, 10002, '2019-05-13 00:00:00', 0);
