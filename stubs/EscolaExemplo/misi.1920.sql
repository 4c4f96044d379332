-- Sample school: the rows of format 1920 (XMLBuilder1920), keys 20000-29999, school year 2019.
INSERT INTO Nacionalidade_Misi (Pk_NacionalidadeMISI, Sigla) VALUES (20001, 'PT');
INSERT INTO Nacionalidade_Misi (Pk_NacionalidadeMISI, Sigla) VALUES (20002, 'BR');
INSERT INTO Freguesias_Misi (Pk_FreguesiasMISI, CodFreg) VALUES (20001, '030101');
INSERT INTO Concelhos_Misi (Pk_ConcelhosMISI, CodConcelho) VALUES (20001, '0301');
INSERT INTO Distritos_Misi (Pk_DistritosMISI, CodDistrito) VALUES (20001, '03');
INSERT INTO FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI, CodFormacao) VALUES (20001, 6);
INSERT INTO FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI, CodFormacao) VALUES (20002, 8);
INSERT INTO Profissao_Misi (Pk_ProfissaoMISI, CodProf) VALUES (20001, '2341');
INSERT INTO Profissao_Misi (Pk_ProfissaoMISI, CodProf) VALUES (20002, '5131');
INSERT INTO SituacaoEmprego_Misi (Pk_SituacaoEmpregoMISI, CodSitEmp) VALUES (20001, 1);
INSERT INTO Parentesco_Misi (Pk_ParentescoMISI, CodPar) VALUES (20001, 1);
INSERT INTO Parentesco_Misi (Pk_ParentescoMISI, CodPar) VALUES (20002, 2);
INSERT INTO T_Codigos_Postais (Id, Codigo, CP3, Localidade) VALUES (20001, '4700', '001', 'Braga');
INSERT INTO CursosArtisticos_CodigoMISI (Pk_CursosArtisticos_CodigoMISI, Fk_Turma, CodCurso) VALUES (20007, 20007, 4);
INSERT INTO CursosCEF_CodigoMISI (Pk_CursosCEF_CodigoMISI, Fk_Curso, CodigoCursoMISI) VALUES (20009, 20009, 611);
INSERT INTO CursosCEF_CodigoMISI (Pk_CursosCEF_CodigoMISI, Fk_Curso, CodigoCursoMISI) VALUES (20010, 20010, 612);
INSERT INTO CursosVoc_CodigoMISI (Pk_CursosVoc_CodigoMISI, Fk_Turma, AreaFormacao) VALUES (20013, 20013, 811);
