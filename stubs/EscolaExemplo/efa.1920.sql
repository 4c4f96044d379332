-- Sample school: the rows of format 1920 (XMLBuilder1920), keys 20000-29999, school year 2019.
-- One EFA class with two subjects and two adult students (ident.1920.sql 20036, 20037).
INSERT INTO C_Modalidade (Pk_Modalidade, TipoEFA, CodigoCursoMISI) VALUES (20001, 3, 762);
INSERT INTO M_Turma (Pk_Turma, Designacao, Fk_Modalidade, Inicio, Fim, Fk_ProfessorDirectorTurma, Termo) VALUES (20001, 'EFA-B3', 20001, '2019-08-26 00:00:00', '2020-07-10 00:00:00', 20004, 0);
INSERT INTO M_DisciplinaTurma (Pk_DisciplinaTurma, Fk_Turma, CodigoMISI, ParametroMISI, Fk_Professor, NumeroTempos) VALUES (20001, 20001, '8101', '1', 20004, 3);
INSERT INTO M_DisciplinaTurma (Pk_DisciplinaTurma, Fk_Turma, CodigoMISI, ParametroMISI, Fk_Professor, NumeroTempos) VALUES (20002, 20001, '8102', '1', 20002, 2);
INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Data, Fk_EncarregadoEducacao, Fk_SituacaoMatricula) VALUES (20036, 20036, 20001, '2019-08-26 00:00:00', 20536, 1);
INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Data, Fk_EncarregadoEducacao, Fk_SituacaoMatricula) VALUES (20037, 20037, 20001, '2019-08-26 00:00:00', 20537, 1);
INSERT INTO M_Avaliacao (Pk_Avaliacao, Fk_Matricula, Fk_Turma, CodigoMISI, Classificacao, DataAvaliacao) VALUES (20001, 20036, 20001, '8101', 'C', '2019-12-06 00:00:00');
INSERT INTO M_Avaliacao (Pk_Avaliacao, Fk_Matricula, Fk_Turma, CodigoMISI, Classificacao, DataAvaliacao) VALUES (20002, 20037, 20001, '8101', 'VC', '2019-12-06 00:00:00');
