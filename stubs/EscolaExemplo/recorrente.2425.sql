-- Sample school, format 2425 (XMLBuilder2425): school year 2024/2025, keys 50000-59999.
-- Class REC10 (year 10)
INSERT INTO M_Turma (Pk_Turma, Designacao, Fk_Ano, AnoLectivo, Fk_ProfessorDirectorTurma, ExportarMISI) VALUES
 (50401, 'REC10', 14, 2024, 50004, 1);
INSERT INTO C_Curso (Pk_Curso, Cod_Me, Codigo_Interno) VALUES
 (50401, 5003, '200');
-- Subjects: matrix, offer (school 1), shift, teacher
INSERT INTO C_MatrizCurricular (Pk_MatrizCurricular, Fk_Curso, Fk_Disciplina, CodigoMISI, ParametroMISI) VALUES
 (50411, 50401, 50411, '4110', 'D'),
 (50412, 50401, 50412, '4210', 'D');
INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma, Fk_Escola, Fk_MatrizCurricular) VALUES
 (50411, 50401, 1, 50411),
 (50412, 50401, 1, 50412);
INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES
 (50411, 50411),
 (50412, 50412);
INSERT INTO M_OfertaProfessor (Pk_OfertaProfessor, Fk_OfertaTurno, Fk_Professor, CargaHoraria) VALUES
 (50411, 50411, 50004, 3),
 (50412, 50412, 50002, 3);
-- Guardians
INSERT INTO M_EncarregadoEducacao (Pk_EncarregadoEducacao, Tipo, Nome, DocIdent, DataNascimento, Sexo, Nif, Residencia, Fk_CodigoPostal, Fk_Freguesia, Fk_Concelho, Fk_Distrito, Telefone, Email, Fk_Nacionalidade, Fk_Naturalidade, Fk_FormacaoProfissional, Fk_Profissao, Fk_SituacaoEmprego, IdTipoDoc) VALUES
 (50023, 50002, 'Ana Campos', '10050023 7ZY3', '1975-03-03 00:00:00', 'F', '210050023', 'Rua das Flores, 23', 50001, 50001, NULL, NULL, '253050023', 'ee50023@mail.pt', 50001, 50001, 50001, 50001, 50001, 5),
 (50024, 50002, 'Ana Valente', '10050024 7ZY4', '1975-03-03 00:00:00', 'F', '210050024', 'Rua das Flores, 24', 50001, 50001, NULL, NULL, '253050024', 'ee50024@mail.pt', 50001, 50001, 50001, 50001, 50001, 5);
-- Enrolments (Pk = student + 100), lines, grades per period and absences
INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, DataMatricula, EncarregadoEducacao, EscalaoEIniciativas, EscalaoAbonoFamilia, TemComputador, TemInternet, TrabalhadorEstudante, EscalaoAse, Despacho50_2005, AlunoComNEE, Fk_ContratoME, ExportarAlunoMISI, ReduzTurma) VALUES
 (50123, 50023, '2024-07-18 00:00:00', 50023, '', 3, 1, 0, 1, 'Escalão A', 0, 0, NULL, 1, 0),
 (50124, 50024, '2024-07-18 00:00:00', 50024, '', 3, 1, 0, 1, 'Escalão A', 0, 0, NULL, 1, 0);
INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula, DataSituacao) VALUES
 (501230, 50123, 50411, 1, NULL),
 (501231, 50123, 50412, 1, NULL),
 (501240, 50124, 50411, 1, NULL),
 (501241, 50124, 50412, 1, NULL);
INSERT INTO M_Classificacao (Pk_Classificacao, Fk_Matricula, Fk_OfertaCurricular, Periodo, Nota, NotaFinal, NotaExame, DataAvaliacao) VALUES
 (5012301, 50123, 50411, 1, '12', NULL, NULL, '2024-12-13 00:00:00'),
 (5012302, 50123, 50411, 2, '13', NULL, NULL, '2025-03-28 00:00:00'),
 (5012303, 50123, 50411, 3, '14', '14', '14', '2025-06-13 00:00:00'),
 (5012311, 50123, 50412, 1, '13', NULL, NULL, '2024-12-13 00:00:00'),
 (5012312, 50123, 50412, 2, '14', NULL, NULL, '2025-03-28 00:00:00'),
 (5012313, 50123, 50412, 3, '15', '15', NULL, '2025-06-13 00:00:00'),
 (5012401, 50124, 50411, 1, '12', NULL, NULL, '2024-12-13 00:00:00'),
 (5012402, 50124, 50411, 2, '13', NULL, NULL, '2025-03-28 00:00:00'),
 (5012403, 50124, 50411, 3, '14', '14', '14', '2025-06-13 00:00:00'),
 (5012411, 50124, 50412, 1, '13', NULL, NULL, '2024-12-13 00:00:00'),
 (5012412, 50124, 50412, 2, '14', NULL, NULL, '2025-03-28 00:00:00'),
 (5012413, 50124, 50412, 3, '15', '15', NULL, '2025-06-13 00:00:00');
INSERT INTO M_Falta (Pk_Falta, Fk_Matricula, Fk_OfertaCurricular, Data, Justificada) VALUES
 (5012300, 50123, 50411, '2024-10-21 00:00:00', 0),
 (5012301, 50123, 50411, '2025-02-17 00:00:00', 1),
 (5012302, 50123, 50411, '2025-05-19 00:00:00', 0),
 (5012310, 50123, 50412, '2024-10-21 00:00:00', 0),
 (5012311, 50123, 50412, '2025-02-17 00:00:00', 1),
 (5012312, 50123, 50412, '2025-05-19 00:00:00', 0),
 (5012400, 50124, 50411, '2024-10-21 00:00:00', 0),
 (5012401, 50124, 50411, '2025-02-17 00:00:00', 1),
 (5012402, 50124, 50411, '2025-05-19 00:00:00', 0),
 (5012410, 50124, 50412, '2024-10-21 00:00:00', 0),
 (5012411, 50124, 50412, '2025-02-17 00:00:00', 1),
 (5012412, 50124, 50412, '2025-05-19 00:00:00', 0);
