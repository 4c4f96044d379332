-- Sample school, base format (school year 2018, keys 10000-19999; tests/XMLBuilderTests.vb reads it).
-- One professional class (year 10, two subjects) with two students: grades of the three periods (the
-- final grade kept as the exam grade, as these courses keep it) and absences.
INSERT INTO C_Curso (Pk_Curso, Cod_Me) VALUES
  (10001, 5481);
INSERT INTO M_Turma (Pk_Turma, Designacao, Fk_Ano, AnoLectivo, ExportarTurmaParaMISI, Fk_EscolaAgrupamento, Fk_ProfessorDirectorTurma) VALUES
  (10001, 'TGPSI', 14, 2018, 1, 10001, 10002);
INSERT INTO C_MatrizCurricular (Pk_MatrizCurricular, Fk_Curso, Fk_Disciplina, CodigoMISI, ParametroMISI) VALUES
  (10001, 10001, 10001, '6101', '1'),
  (10002, 10001, 10002, '6102', '1');
INSERT INTO C_DistribuicaoCurricular (Pk_DistribuicaoCurricular, Fk_MatrizCurricular) VALUES
  (10001, 10001),
  (10002, 10002);
INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma, Fk_Escola, Fk_DistribuicaoCurricular) VALUES
  (10001, 10001, 1, 10001),
  (10002, 10001, 1, 10002);
INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES
  (10001, 10001),
  (10002, 10002);
INSERT INTO M_OfertaProfessor (Pk_OfertaProfessor, Fk_OfertaTurno, Fk_Professor, CargaHoraria) VALUES
  (10001, 10001, 10002, 3),
  (10002, 10002, 10003, 2);
INSERT INTO M_EncarregadoEducacao (Pk_EncarregadoEducacao, Tipo, Nome, TipoDocumentoIdentificacao, DocIdent, DataNascimento, Sexo, Nif, Residencia, Fk_CodigoPostal, Fk_Freguesia, Telefone, Email, Fk_Nacionalidade, Fk_Naturalidade, Fk_FormacaoProfissional, Fk_Profissao, Fk_SituacaoEmprego) VALUES
  (10027, 10002, 'EE de aluno 27', 1, '15000027', '1975-05-05 00:00:00', 'F', '220000027', 'Travessa 27', 10002, 10002, '931000027', 'ee27@exemplo.pt', 10001, 10002, 10002, 10002, 10002),
  (10028, 10002, 'EE de aluno 28', 1, '15000028', '1975-05-05 00:00:00', 'F', '220000028', 'Travessa 28', 10002, 10002, '931000028', 'ee28@exemplo.pt', 10001, 10002, 10002, 10002, 10002);
INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, DataMatricula, EncarregadoEducacao, EscalaoEIniciativas, EscalaoAbonoFamilia, TemComputador, TemInternet, TrabalhadorEstudante, EscalaoAse, Despacho50_2005, AlunoComNEE, MatriculaActiva, ExportarMISI, Fk_ContratoME, CodigoMISI_Nee, AlunoCEI) VALUES
  (10027, 10027, '2018-07-12 00:00:00', 10027, 'A', 2, 1, 1, 0, 'Escalão A', 0, 0, 1, 1, NULL, NULL, 0),
  (10028, 10028, '2018-07-12 00:00:00', 10028, 'A', 2, 1, 1, 0, 'Escalão A', 0, 0, 1, 1, NULL, NULL, 0);
INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula) VALUES
  (10001, 10027, 10001, 1),
  (10002, 10027, 10002, 1),
  (10003, 10028, 10001, 1),
  (10004, 10028, 10002, 1);
INSERT INTO M_Classificacao (Pk_Classificacao, Fk_Matricula, Fk_OfertaCurricular, Periodo, Nota, DataAvaliacao, NotaFinal, NotaExame) VALUES
  (10001, 10027, 10001, 1, '12', '2018-12-10 00:00:00', NULL, NULL),
  (10002, 10027, 10001, 2, '14', '2019-03-29 00:00:00', NULL, NULL),
  (10003, 10027, 10001, 3, '15', '2019-06-07 00:00:00', '15', '16'),
  (10004, 10027, 10002, 1, '13', '2018-12-10 00:00:00', NULL, NULL),
  (10005, 10027, 10002, 2, '15', '2019-03-29 00:00:00', NULL, NULL),
  (10006, 10027, 10002, 3, '16', '2019-06-07 00:00:00', '16', '17'),
  (10007, 10028, 10001, 1, '12', '2018-12-10 00:00:00', NULL, NULL),
  (10008, 10028, 10001, 2, '14', '2019-03-29 00:00:00', NULL, NULL),
  (10009, 10028, 10001, 3, '15', '2019-06-07 00:00:00', '15', '16'),
  (10010, 10028, 10002, 1, '13', '2018-12-10 00:00:00', NULL, NULL),
  (10011, 10028, 10002, 2, '15', '2019-03-29 00:00:00', NULL, NULL),
  (10012, 10028, 10002, 3, '16', '2019-06-07 00:00:00', '16', '17');
INSERT INTO M_Falta (Pk_Falta, Fk_Matricula, Fk_OfertaCurricular, Data, Justificada) VALUES
  (10001, 10027, 10001, '2018-10-11 00:00:00', 1),
  (10002, 10027, 10001, '2019-02-11 00:00:00', 1),
  (10003, 10027, 10001, '2019-02-12 00:00:00', 0),
  (10004, 10027, 10001, '2019-05-11 00:00:00', 1),
  (10005, 10027, 10001, '2019-05-12 00:00:00', 0),
  (10006, 10027, 10001, '2019-05-13 00:00:00', 0),
  (10007, 10027, 10002, '2018-10-11 00:00:00', 1),
  (10008, 10027, 10002, '2019-02-11 00:00:00', 1),
  (10009, 10027, 10002, '2019-02-12 00:00:00', 0),
  (10010, 10027, 10002, '2019-05-11 00:00:00', 1),
  (10011, 10027, 10002, '2019-05-12 00:00:00', 0),
  (10012, 10027, 10002, '2019-05-13 00:00:00', 0),
  (10013, 10028, 10001, '2018-10-11 00:00:00', 1),
  (10014, 10028, 10001, '2019-02-11 00:00:00', 1),
  (10015, 10028, 10001, '2019-02-12 00:00:00', 0),
  (10016, 10028, 10001, '2019-05-11 00:00:00', 1),
  (10017, 10028, 10001, '2019-05-12 00:00:00', 0),
  (10018, 10028, 10001, '2019-05-13 00:00:00', 0),
  (10019, 10028, 10002, '2018-10-11 00:00:00', 1),
  (10020, 10028, 10002, '2019-02-11 00:00:00', 1),
  (10021, 10028, 10002, '2019-02-12 00:00:00', 0),
  (10022, 10028, 10002, '2019-05-11 00:00:00', 1),
  (10023, 10028, 10002, '2019-05-12 00:00:00', 0),
  (10024, 10028, 10002, '2019-05-13 00:00:00', 0);
