-- Sample school, base format (school year 2018, keys 10000-19999; tests/XMLBuilderTests.vb reads it).
-- One EFA class (basic, type 3) running the whole year, two subjects, two students: one evaluation per
-- subject (1st and 2nd period).
INSERT INTO C_Modalidade (Pk_Modalidade, TipoEFA, CodigoCursoMISI) VALUES
  (10001, 3, 762);
INSERT INTO M_Turma (Pk_Turma, Designacao, Fk_Modalidade, Inicio, Fim, Fk_ProfessorDirectorTurma, Termo) VALUES
  (10001, 'EFA-B3', 10001, '2018-08-27 00:00:00', '2019-07-12 00:00:00', 10004, 0);
INSERT INTO M_DisciplinaTurma (Pk_DisciplinaTurma, Fk_Turma, CodigoMISI, ParametroMISI, Fk_Professor, NumeroTempos) VALUES
  (10001, 10001, '8101', '1', 10004, 3),
  (10002, 10001, '8102', '1', 10001, 2);
INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Data, Fk_EncarregadoEducacao, Fk_SituacaoMatricula) VALUES
  (10031, 10031, 10001, '2018-08-20 00:00:00', 10031, 1),
  (10032, 10032, 10001, '2018-08-20 00:00:00', 10032, 1);
INSERT INTO M_Avaliacao (Pk_Avaliacao, Fk_Matricula, Fk_Turma, CodigoMISI, Classificacao, DataAvaliacao) VALUES
  (10001, 10031, 10001, '8101', 'C', '2018-12-07 00:00:00'),
  (10002, 10031, 10001, '8102', 'VC', '2019-03-22 00:00:00'),
  (10003, 10032, 10001, '8101', 'C', '2018-12-07 00:00:00'),
  (10004, 10032, 10001, '8102', 'VC', '2019-03-22 00:00:00');
