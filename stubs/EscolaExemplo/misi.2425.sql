-- Sample school, format 2425 (XMLBuilder2425): school year 2024/2025, keys 50000-59999.
-- MISI codes: nationalities, parishes, postal codes, education, professions, employment, kinship
INSERT INTO Nacionalidade_Misi (Pk_NacionalidadeMISI, Sigla) VALUES
 (50001, 'PT'),
 (50002, 'BR'),
 (50003, 'UA');
INSERT INTO Freguesias_Misi (Pk_FreguesiasMISI, CodFreg) VALUES
 (50001, '030312'),
 (50002, '031320');
INSERT INTO T_Codigos_Postais (Id, Codigo, CP3, Localidade) VALUES
 (50001, '4700', '312', 'Braga'),
 (50002, '4800', '045', 'Guimarães');
INSERT INTO FormacaoAcademica_Misi (Pk_FormacaoAcademicaMISI, CodFormacao) VALUES
 (50001, 6),
 (50002, 8);
INSERT INTO Profissao_Misi (Pk_ProfissaoMISI, CodProf) VALUES
 (50001, '2341'),
 (50002, '5223');
INSERT INTO SituacaoEmprego_Misi (Pk_SituacaoEmpregoMISI, CodSitEmp) VALUES
 (50001, 1),
 (50002, 3);
INSERT INTO Parentesco_Misi (Pk_ParentescoMISI, CodPar) VALUES
 (50001, 1),
 (50002, 2);
-- MISI codes of the CEF courses, the artistic course of 6ART, the training area of VOC10
INSERT INTO CursosCEF_CodigoMISI (Pk_CursosCEF_CodigoMISI, Fk_Curso, CodigoCursoMISI) VALUES
 (50001, 50003, 762),
 (50002, 50007, 812);
INSERT INTO CursosArtisticos_CodigoMISI (Pk_CursosArtisticos_CodigoMISI, Fk_Turma, CodCurso) VALUES
 (50001, 50210, 4);
INSERT INTO CursosVoc_CodigoMISI (Pk_CursosVoc_CodigoMISI, Fk_Turma, AreaFormacao) VALUES
 (50001, 50213, 811);
