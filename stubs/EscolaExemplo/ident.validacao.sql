-- Pre-export checks (Validacao), school year 2022: keys 60000-69999. Run: validar 2022 1
-- 2022/23 and the year names of its classes.
INSERT INTO AnoLectivo (Pk_AnoLectivo, Ano, P1DataInicio, P1DataFim, P2DataInicio, P2DataFim, P3DataInicio, P3DataFim)
VALUES (60001, 2022, '2022-09-13 00:00:00', '2022-12-16 00:00:00', '2023-01-03 00:00:00', '2023-03-31 00:00:00', '2023-04-17 00:00:00', '2023-06-30 00:00:00');
INSERT INTO NomeAnoEscolar (Pk_NomeAnoEscolar, Fk_NivelEnsino, NomeAbreviadoParaTurma) VALUES (60005, 2, '5.º'), (60007, 3, '7.º');

-- Students. 60001 and 60005 are right (a citizen card and a BI); 60002-60004 are wrong;
-- 60009 is wrong but not enrolled in 2022, so no check sees it.
INSERT INTO IdentAluno (Pk_IdentAluno, NumeroProcesso, Nome, Sexo, Nascimento, Id_TipoDocIdent, OutroDocIdent, SubsidioNumero,
  Id_Nacionalidade, Id_NaturalidadePais, Id_Freguesia_Residencia,
  Id_Nacionalidade_Mae, Id_Naturalidade_Mae, Codigo_Nivel_Mae, Codigo_Socio_Mae, Id_SituacaoEmp_Mae,
  Id_Nacionalidade_Pai, Id_Naturalidade_Pai, Codigo_Nivel_Pai, Codigo_Socio_Pai, Id_SituacaoEmp_Pai, Codigo_Prof_Mae, Codigo_Prof_Pai) VALUES
 (60001, 60001, 'Ana Certa', 'F', '2011-03-02 00:00:00', 5, '12345678 9 ZZ1', '12345678901', 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001),
 (60002, 60002, 'Bruno Documentos', NULL, NULL, 5, '12345678 9 ZZ2', '123', 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001),
 (60003, 60003, ' ', 'M', '2010-05-20 00:00:00', 0, '', '12345678901', 69999, 0, 69999, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001),
 (60004, 60004, 'Carla Pais', 'F', '2010-01-10 00:00:00', 2, 'P123456', '12345678901', 60001, 60001, 60001, 69999, 0, 69999, 69999, 0, 0, 0, 0, 0, 0, 60001, 0),
 (60005, 60005, 'Duarte Bilhete', 'M', '2011-07-07 00:00:00', 1, '12345678', '12345678901', 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001, 60001),
 (60009, 60009, NULL, NULL, NULL, 0, NULL, NULL, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0);

-- Teachers. 60001 is right; 60002-60005 have no usable tax number; 60009 has none but teaches
-- no class of 2022.
INSERT INTO Professor (Pk_Professor, Nome, NumeroContribuinte) VALUES
 (60001, 'Rui Certo', '123456789'),
 (60002, 'Sara Sem NIF', NULL),
 (60003, 'Tiago Vazio', ''),
 (60004, 'Ursula Curto', '12345'),
 (60005, 'Vasco Letras', '12345678A'),
 (60009, 'Xavier Sem Turma', NULL);
