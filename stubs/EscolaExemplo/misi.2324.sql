-- Sample school: the rows of format 2324 (XMLBuilder2324), keys 40000-49999, school year 2023.
INSERT INTO Nacionalidade_Misi (Pk_NacionalidadeMISI, Sigla) VALUES (40001, 'PT');
INSERT INTO Nacionalidade_Misi (Pk_NacionalidadeMISI, Sigla) VALUES (40002, 'BR');
INSERT INTO Freguesias_Misi (Pk_FreguesiasMISI, CodFreg) VALUES (40001, '030101');
INSERT INTO Concelhos_Misi (Pk_ConcelhosMISI, CodConcelho) VALUES (40001, '0301');
INSERT INTO Distritos_Misi (Pk_DistritosMISI, CodDistrito) VALUES (40001, '03');
INSERT INTO FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI, CodFormacao) VALUES (40001, 6);
INSERT INTO FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI, CodFormacao) VALUES (40002, 8);
INSERT INTO Profissao_Misi (Pk_ProfissaoMISI, CodProf) VALUES (40001, '2341');
INSERT INTO Profissao_Misi (Pk_ProfissaoMISI, CodProf) VALUES (40002, '5131');
INSERT INTO SituacaoEmprego_Misi (Pk_SituacaoEmpregoMISI, CodSitEmp) VALUES (40001, 1);
INSERT INTO Parentesco_Misi (Pk_ParentescoMISI, CodPar) VALUES (40001, 1);
INSERT INTO Parentesco_Misi (Pk_ParentescoMISI, CodPar) VALUES (40002, 2);
INSERT INTO T_Codigos_Postais (Id, Codigo, CP3, Localidade) VALUES (40001, '4700', '001', 'Braga');
INSERT INTO CursosArtisticos_CodigoMISI (Pk_CursosArtisticos_CodigoMISI, Fk_Turma, CodCurso) VALUES (40007, 40007, 4);
INSERT INTO CursosCEF_CodigoMISI (Pk_CursosCEF_CodigoMISI, Fk_Curso, CodigoCursoMISI) VALUES (40009, 40009, 611);
INSERT INTO CursosCEF_CodigoMISI (Pk_CursosCEF_CodigoMISI, Fk_Curso, CodigoCursoMISI) VALUES (40010, 40010, 612);
INSERT INTO CursosVoc_CodigoMISI (Pk_CursosVoc_CodigoMISI, Fk_Turma, AreaFormacao) VALUES (40013, 40013, 811);
