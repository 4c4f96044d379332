-- Pre-export checks (Validacao), school year 2022: keys 60000-69999. Run: validar 2022 1
-- Classes: 60001 right; 60002 has no summary settings (so no minutes either); 60003 has 40-minute
-- periods and an exported subject without a MISI code; 60004 has an exported subject whose shift
-- has no teacher. Class 60001 also has a subject not exported, without code or teacher: not flagged.
INSERT INTO M_Turma (Pk_Turma, Fk_Ano, Fk_Escola, Designacao, AnoLectivo) VALUES
 (60001, 60005, 1, 'A', 2022), (60002, 60005, 1, 'B', 2022), (60003, 60007, 1, 'A', 2022), (60004, 60007, 1, 'B', 2022);
INSERT INTO T_DadosExtraTurma (Pk_DadosExtraTurma, Fk_Turma, Chave, Valor) VALUES
 (60001, 60001, 9, '{"MinutosTempoLectivo":50}'), (60003, 60003, 9, '{"MinutosTempoLectivo":40}'), (60004, 60004, 9, '{"MinutosTempoLectivo":45}');
INSERT INTO M_OfertaCurricular (Pk_OfertaCurricular, Fk_Turma, Fk_MatrizCurricular) VALUES
 (60001, 60001, 60001), (60002, 60002, 60002), (60003, 60003, 60003), (60004, 60004, 60004), (60005, 60004, 60005), (60006, 60001, 60006), (60007, 60003, 60007);
INSERT INTO M_OfertaTurno (Pk_OfertaTurno, Fk_OfertaCurricular) VALUES
 (60001, 60001), (60002, 60002), (60003, 60003), (60004, 60004), (60005, 60005), (60006, 60006), (60007, 60007);
INSERT INTO M_OfertaProfessor (Pk_OfertaProfessor, Fk_OfertaTurno, Fk_Professor) VALUES
 (60001, 60001, 60001), (60002, 60002, 60002), (60003, 60003, 60003), (60004, 60004, 60004), (60005, 60007, 60005);
INSERT INTO M_DisciplinaTurmaMISI (Pk_DisciplinaTurmaMISI, Fk_Turma, Fk_MatrizCurricular, CodigoMISI, ExportarParaMISI) VALUES
 (60001, 60001, 60001, 601, 1), (60002, 60002, 60002, 602, 1), (60003, 60003, 60003, NULL, 1), (60004, 60004, 60004, 604, 1),
 (60005, 60004, 60005, 605, 1), (60006, 60001, 60006, NULL, 0), (60007, 60003, 60007, 607, 1);
-- Enrolments of 2022 (student 60002 in two classes, reported once).
INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Fk_Nivel, Fk_SituacaoDaMatricula, DataMatricula, ExportaAlunoMISI) VALUES
 (60001, 60001, 60001, 2, 1, '2022-07-15 00:00:00', 1), (60002, 60002, 60001, 2, 1, '2022-07-15 00:00:00', 1),
 (60003, 60002, 60002, 2, 1, '2022-07-15 00:00:00', 1), (60004, 60003, 60003, 3, 1, '2022-07-15 00:00:00', 1),
 (60005, 60004, 60004, 3, 1, '2022-07-15 00:00:00', 1), (60006, 60005, 60002, 2, 1, '2022-07-15 00:00:00', 1);
