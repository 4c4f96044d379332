-- Pre-export checks (Validacao): the MISI codes the students use (keys 60000-69999; 69999 is in no list).
INSERT INTO Nacionalidade_Misi (Pk_NacionalidadeMISI, Sigla) VALUES (60001, 'PT');
INSERT INTO Freguesias_Misi (Pk_FreguesiasMISI, CodFreg) VALUES (60001, '110601');
INSERT INTO FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI, CodFormacao) VALUES (60001, 5);
INSERT INTO Profissao_Misi (Pk_ProfissaoMISI, CodProf) VALUES (60001, '2341');
INSERT INTO SituacaoEmprego_Misi (Pk_SituacaoEmpregoMISI, CodSitEmp) VALUES (60001, 1);
