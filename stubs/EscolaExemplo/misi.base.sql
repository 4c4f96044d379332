-- Sample school, base format (school year 2018, keys 10000-19999; tests/XMLBuilderTests.vb reads it).
-- The ministry's codes that the students, guardians and classes above use.
INSERT INTO Nacionalidade_Misi (Pk_NacionalidadeMISI, Sigla) VALUES
  (10001, 'PT'),
  (10002, 'BR');
INSERT INTO Freguesias_Misi (Pk_FreguesiasMISI, CodFreg) VALUES
  (10001, '131202'),
  (10002, '110608');
INSERT INTO T_Codigos_Postais (Id, Codigo, CP3, Localidade) VALUES
  (10001, '4000', '322', 'Porto'),
  (10002, '1000', '001', 'Lisboa');
INSERT INTO FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI, CodFormacao) VALUES
  (10001, 5),
  (10002, 7);
INSERT INTO Profissao_Misi (Pk_ProfissaoMISI, CodProf) VALUES
  (10001, '2341'),
  (10002, '5223');
INSERT INTO SituacaoEmprego_Misi (Pk_SituacaoEmpregoMISI, CodSitEmp) VALUES
  (10001, 1),
  (10002, 3);
INSERT INTO Parentesco_Misi (Pk_ParentescoMISI, CodPar) VALUES
  (10001, 1),
  (10002, 2),
  (10003, 4);
INSERT INTO CursosArtisticos_CodigoMISI (Pk_CursosArtisticos_CodigoMISI, Fk_Turma, CodCurso) VALUES
  (10001, 10006, 3);
INSERT INTO CursosCEF_CodigoMISI (Pk_CursosCEF_CodigoMISI, Fk_Curso, CodigoCursoMISI) VALUES
  (10001, 10001, 762),
  (10002, 10004, 811);
INSERT INTO CursosVoc_CodigoMISI (Pk_CursosVoc_CodigoMISI, Fk_Turma, AreaFormacao) VALUES
  (10001, 10009, 341),
  (10002, 10013, 482);
