-- XMLBuilder2122Tests: a small school of year 2021 (a class of 10th year, 7A and 7B grouped for the ministry, a home-schooled, a Decree-Law 357, a professional and a recurrent student).
INSERT INTO M_Turma (Pk_Turma, Designacao, Fk_Ano, AnoLectivo, ExportarTurmaParaMISI, Fk_EscolaAgrupamento, Fk_ProfessorDirectorTurma) VALUES (30101, '10PROF', 14, 2021, 1, 30001, 30003);
INSERT INTO C_Curso (Pk_Curso, Cod_Me) VALUES (30101, 5123);
INSERT INTO C_MatrizCurricular (Pk_MatrizCurricular, Fk_Curso, Fk_Disciplina, CodigoMISI, ParametroMISI) VALUES (30101, 30101, 30101, 301, 0);
INSERT INTO C_DistribuicaoCurricular (Pk_DistribuicaoCurricular, Fk_MatrizCurricular) VALUES (30101, 30101);
INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma, Fk_Escola, Fk_DistribuicaoCurricular) VALUES (30101, 30101, 1, 30101);
INSERT INTO T_TipoContratoMEMISI (Pk_TipoContratoME, CodME) VALUES (30101, 1);
INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES (30101, 30101);
INSERT INTO M_OfertaProfessor (Pk_OfertaProfessor, Fk_OfertaTurno, Fk_Professor, CargaHoraria) VALUES (30101, 30101, 30003, 4);
INSERT INTO M_EncarregadoEducacao (Pk_EncarregadoEducacao, Tipo, Nome, DocIdent, DataNascimento, Sexo, Nif, Residencia, Fk_CodigoPostal, Fk_Freguesia, Fk_Concelho, Fk_Distrito, Telefone, Email, Fk_Nacionalidade, Fk_Naturalidade, Fk_FormacaoProfissional, Fk_Profissao, Fk_SituacaoEmprego, TipoDocumentoIdentificacao) VALUES (30532, 30002, 'EE de aluno 30032', '10030532', '1980-03-03 00:00:00', 'F', '220030532', 'Av. Central 532', 30001, 30001, 30001, 30001, '920000532', 'ee532@mail.pt', 30001, 30001, 30002, 30002, 30001, 5);
INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, DataMatricula, EncarregadoEducacao, EscalaoEIniciativas, EscalaoAbonoFamilia, TemComputador, TemInternet, TrabalhadorEstudante, EscalaoAse, Despacho50_2005, AlunoComNEE, Fk_ContratoME, MatriculaActiva, ExportarMISI, CodigoMISI_Nee, AlunoCEI) VALUES (30032, 30032, '2021-07-15 00:00:00', 30532, 1, 3, 1, 1, 0, 'Escalão B', 0, 0, 30101, 1, 1, 0, 0);
INSERT INTO M_LinhaMatricula (Pk_LinhaMatricula, Fk_Matricula, Fk_OfertaTurno, Fk_SituacaoMatricula, DataSituacao) VALUES (30032, 30032, 30101, 1, '2021-07-15 00:00:00');
INSERT INTO M_Classificacao (Pk_Classificacao, Fk_Matricula, Fk_OfertaCurricular, Periodo, Nota, NotaFinal, NotaExame, DataAvaliacao) VALUES (30321, 30032, 30101, 1, 12, NULL, NULL, '2021-12-12 00:00:00');
INSERT INTO M_Classificacao (Pk_Classificacao, Fk_Matricula, Fk_OfertaCurricular, Periodo, Nota, NotaFinal, NotaExame, DataAvaliacao) VALUES (30322, 30032, 30101, 2, 13, NULL, NULL, '2022-03-19 00:00:00');
INSERT INTO M_Classificacao (Pk_Classificacao, Fk_Matricula, Fk_OfertaCurricular, Periodo, Nota, NotaFinal, NotaExame, DataAvaliacao) VALUES (30323, 30032, 30101, 3, 14, 14, 15, '2022-06-11 00:00:00');
INSERT INTO M_Falta (Pk_Falta, Fk_Matricula, Fk_OfertaCurricular, Data, Justificada) VALUES (30320, 30032, 30101, '2021-10-11 00:00:00', 0);
INSERT INTO M_Falta (Pk_Falta, Fk_Matricula, Fk_OfertaCurricular, Data, Justificada) VALUES (30321, 30032, 30101, '2022-02-07 00:00:00', 1);
INSERT INTO M_Falta (Pk_Falta, Fk_Matricula, Fk_OfertaCurricular, Data, Justificada) VALUES (30322, 30032, 30101, '2022-05-08 00:00:00', 0);
