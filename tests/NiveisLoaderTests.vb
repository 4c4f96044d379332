Imports ExportacaoMISI.Niveis

Public Class NiveisLoaderTests

    <Fact>
    Public Sub EachBasicEnrolmentGetsTheLevelOfItsKind()
        School.Open(("basico", "INSERT INTO M_Turma (Pk_Turma, AnoLectivo) VALUES (1, 2024), (2, 2023);
            INSERT INTO M_Matricula (Pk_Matricula, Fk_Aluno, Fk_Turma, Fk_Nivel, AlunoPIEF, EnsinoArtisticoIntegrado) VALUES
              (1, 1, 1, 5, 0, 0), (2, 2, 1, 11, NULL, NULL), (3, 3, 1, 9, 1, 0), (4, 4, 1, 10, 0, 1), (5, 5, 1, 2, 0, 0), (6, 6, 2, 5, 0, 0);"),
            ("misi", "INSERT INTO CursosArtisticos_CodigoMISI (Fk_Turma, CodCurso) VALUES (1, 3);"))
        SharedVars.AnoExportar = 2024
        SharedVars.DataExportacao = New Date(2024, 9, 30)

        Dim niveis = New Loader().GetAllNivelData(2024)

        Dim regular = niveis.OfType(Of RegularEB)().ToDictionary(Function(n) n.pkMatricula, Function(n) n.ToXML().ToString(SaveOptions.DisableFormatting))
        Assert.Equal({1, 2}, regular.Keys.OrderBy(Function(k) k))
        Assert.Equal("<Basico><RegularEB><CicloEB>1</CicloEB><AnoEB>1</AnoEB></RegularEB></Basico>", regular(1))
        Assert.Equal("<Basico><RegularEB><CicloEB>3</CicloEB><AnoEB>7</AnoEB></RegularEB></Basico>", regular(2))
        Assert.Equal({3}, niveis.OfType(Of PIEFEB)().Select(Function(n) n.pkMatricula))
        Assert.Equal({4}, niveis.OfType(Of ArtisticoEB)().Select(Function(n) n.pkMatricula))
        Assert.Equal({5}, niveis.OfType(Of PreEscolar)().Select(Function(n) n.pkMatricula))
        Assert.DoesNotContain(niveis, Function(n) n.pkMatricula = 6)
    End Sub

End Class
