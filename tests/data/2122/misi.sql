-- XMLBuilder2122Tests: a small school of year 2021 (a class of 10th year, 7A and 7B grouped for the ministry, a home-schooled, a Decree-Law 357, a professional and a recurrent student).
INSERT INTO Nacionalidade_Misi (Pk_NacionalidadeMISI, Sigla) VALUES (30001, 'PT');
INSERT INTO Nacionalidade_Misi (Pk_NacionalidadeMISI, Sigla) VALUES (30002, 'BR');
INSERT INTO Freguesias_Misi (Pk_FreguesiasMISI, CodFreg) VALUES (30001, '030101');
INSERT INTO Concelhos_Misi (Pk_ConcelhosMISI, CodConcelho) VALUES (30001, '0301');
INSERT INTO Distritos_Misi (Pk_DistritosMISI, CodDistrito) VALUES (30001, '03');
INSERT INTO FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI, CodFormacao) VALUES (30001, 6);
INSERT INTO FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI, CodFormacao) VALUES (30002, 8);
INSERT INTO Profissao_Misi (Pk_ProfissaoMISI, CodProf) VALUES (30001, '2341');
INSERT INTO Profissao_Misi (Pk_ProfissaoMISI, CodProf) VALUES (30002, '5131');
INSERT INTO SituacaoEmprego_Misi (Pk_SituacaoEmpregoMISI, CodSitEmp) VALUES (30001, 1);
INSERT INTO Parentesco_Misi (Pk_ParentescoMISI, CodPar) VALUES (30001, 1);
INSERT INTO Parentesco_Misi (Pk_ParentescoMISI, CodPar) VALUES (30002, 2);
INSERT INTO T_Codigos_Postais (Id, Codigo, CP3, Localidade) VALUES (30001, '4700', '001', 'Braga');
