-- Sample school, format 2425 (XMLBuilder2425): school year 2024/2025, keys 50000-59999.
-- Class TGPSI1 (year 10)
INSERT INTO M_Turma (Pk_Turma, Designacao, Fk_Ano, AnoLectivo, Fk_ProfessorDirectorTurma, ExportarTurmaParaMISI, Fk_EscolaAgrupamento) VALUES
 (50301, 'TGPSI1', 14, 2024, 50003, 1, 50000);
INSERT INTO C_Curso (Pk_Curso, Cod_Me) VALUES
 (50301, 5002);
-- Subjects: matrix, offer (school 1), shift, teacher
INSERT INTO C_MatrizCurricular (Pk_MatrizCurricular, Fk_Curso, Fk_Disciplina, CodigoMISI, ParametroMISI) VALUES
 (50311, 50301, 50311, '8101', 'D'),
 (50312, 50301, 50312, '8102', 'D');
INSERT INTO C_DistribuicaoCurricular (Pk_DistribuicaoCurricular, Fk_MatrizCurricular) VALUES
 (50311, 50311),
 (50312, 50312);
INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma, Fk_Escola, Fk_DistribuicaoCurricular) VALUES
 (50311, 50301, 1, 50311),
 (50312, 50301, 1, 50312);
INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES
 (50311, 50311),
 (50312, 50312);
INSERT INTO M_OfertaProfessor (Pk_OfertaProfessor, Fk_OfertaTurno, Fk_Professor, CargaHoraria) VALUES
 (50311, 50311, 50003, 3),
 (50312, 50312, 50001, 4);
-- Guardians
INSERT INTO M_EncarregadoEducacao (Pk_EncarregadoEducacao, Tipo, Nome, DocIdent, DataNascimento, Sexo, Nif, Residencia, Fk_CodigoPostal, Fk_Freguesia, Fk_Concelho, Fk_Distrito, Telefone, Email, Fk_Nacionalidade, Fk_Naturalidade, Fk_FormacaoProfissional, Fk_Profissao, Fk_SituacaoEmprego, TipoDocumentoIdentificacao) VALUES
 (50021, 50002, 'Ana Queirós', '10050021 7ZY1', '1975-03-03 00:00:00', 'F', '210050021', 'Rua das Flores, 21', 50001, 50001, NULL, NULL, '253050021', 'ee50021@mail.pt', 50001, 50001, 50001, 50001, 50001, 5),
 (50022, 50002, 'Ana Amaral', '10050022 7ZY2', '1975-03-03 00:00:00', 'F', '210050022', 'Rua das Flores, 22', 50001, 50001, NULL, NULL, '253050022', 'ee50022@mail.pt', 50001, 50001, 50001, 50001, 50001, 5);
-- Enrolments (Pk = student + 100), lines, grades per period and absences
INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, DataMatricula, EncarregadoEducacao, EscalaoEIniciativas, EscalaoAbonoFamilia, TemComputador, TemInternet, TrabalhadorEstudante, EscalaoAse, Despacho50_2005, AlunoComNEE, Fk_ContratoME, MatriculaActiva, ExportarMISI, CodigoMISI_Nee, AlunoCEI) VALUES
 (50121, 50021, '2024-07-18 00:00:00', 50021, '', 3, 1, 0, 0, 'Escalão A', 0, 0, NULL, 1, 1, 0, 0),
 (50122, 50022, '2024-07-18 00:00:00', 50022, '', 3, 1, 0, 0, 'Escalão A', 0, 0, NULL, 1, 1, 0, 0);
INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula, DataSituacao) VALUES
 (501210, 50121, 50311, 1, NULL),
 (501211, 50121, 50312, 1, NULL),
 (501220, 50122, 50311, 1, NULL),
 (501221, 50122, 50312, 1, NULL);
INSERT INTO M_Classificacao (Pk_Classificacao, Fk_Matricula, Fk_OfertaCurricular, Periodo, Nota, NotaFinal, NotaExame, DataAvaliacao) VALUES
 (5012101, 50121, 50311, 1, '12', NULL, NULL, '2024-12-13 00:00:00'),
 (5012102, 50121, 50311, 2, '13', NULL, NULL, '2025-03-28 00:00:00'),
 (5012103, 50121, 50311, 3, '14', '14', '14', '2025-06-13 00:00:00'),
 (5012111, 50121, 50312, 1, '13', NULL, NULL, '2024-12-13 00:00:00'),
 (5012112, 50121, 50312, 2, '14', NULL, NULL, '2025-03-28 00:00:00'),
 (5012113, 50121, 50312, 3, '15', '15', NULL, '2025-06-13 00:00:00'),
 (5012201, 50122, 50311, 1, '12', NULL, NULL, '2024-12-13 00:00:00'),
 (5012202, 50122, 50311, 2, '13', NULL, NULL, '2025-03-28 00:00:00'),
 (5012203, 50122, 50311, 3, '14', '14', '14', '2025-06-13 00:00:00'),
 (5012211, 50122, 50312, 1, '13', NULL, NULL, '2024-12-13 00:00:00'),
 (5012212, 50122, 50312, 2, '14', NULL, NULL, '2025-03-28 00:00:00'),
 (5012213, 50122, 50312, 3, '15', '15', NULL, '2025-06-13 00:00:00');
INSERT INTO M_Falta (Pk_Falta, Fk_Matricula, Fk_OfertaCurricular, Data, Justificada) VALUES
 (5012100, 50121, 50311, '2024-10-21 00:00:00', 0),
 (5012101, 50121, 50311, '2025-02-17 00:00:00', 1),
 (5012102, 50121, 50311, '2025-05-19 00:00:00', 0),
 (5012110, 50121, 50312, '2024-10-21 00:00:00', 0),
 (5012111, 50121, 50312, '2025-02-17 00:00:00', 1),
 (5012112, 50121, 50312, '2025-05-19 00:00:00', 0),
 (5012200, 50122, 50311, '2024-10-21 00:00:00', 0),
 (5012201, 50122, 50311, '2025-02-17 00:00:00', 1),
 (5012202, 50122, 50311, '2025-05-19 00:00:00', 0),
 (5012210, 50122, 50312, '2024-10-21 00:00:00', 0),
 (5012211, 50122, 50312, '2025-02-17 00:00:00', 1),
 (5012212, 50122, 50312, '2025-05-19 00:00:00', 0);
