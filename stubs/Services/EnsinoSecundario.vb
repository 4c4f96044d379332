' Stand-in for the host's services of InovarServices.EnsinoSecundario (secondary education: course codes, classes and situation of enrolments).
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports BAS = InovarDal.DALENSINOBASICO

Namespace InovarServices.EnsinoSecundario

    ''' <summary>
    ''' The internal course codes (C_Curso.Codigo_Interno) of the secondary courses, by kind, and
    ''' the MISI course code of each.
    ''' </summary>
    Public Class CodigosCursoSecundario

        ' Scientific-humanistic courses: internal codes by MISI course code.
        Private Shared ReadOnly CientificoHumanisticos As New Dictionary(Of Integer, Integer()) From {
            {1, {200, 278, 613, 635, 697}},
            {2, {201, 279, 614, 636, 698}},
            {6, {202, 280, 615, 637, 699}},
            {5, {203, 281, 616, 638, 700}}}

        ' Artistic (specialised) courses: internal codes by MISI course code.
        Private Shared ReadOnly Artisticos As New Dictionary(Of Integer, Integer()) From {
            {21, {340, 639}},
            {22, {341, 640}},
            {23, {342, 641}},
            {20, {343, 642}},
            {10, {344, 643}},
            {9, {345, 644}},
            {3, {346, 645}},
            {1, {347, 646}}}

        ' Artistic courses shared by several schools (music and dance in common plans).
        Private Shared ReadOnly ArtisticosComuns As New Dictionary(Of Integer, Integer()) From {
            {10, {682}},
            {9, {681}},
            {3, {683}},
            {1, {684}},
            {22, {486, 487, 647}}}

        ''' <summary>The internal codes of the scientific-humanistic courses (a new list each call,
        ''' which the caller may extend).</summary>
        Public Shared Function CodigosCientificoHumanisticos() As List(Of Integer)
            Return CientificoHumanisticos.Values.SelectMany(Function(c) c).ToList()
        End Function

        ''' <summary>The internal codes of the specialised artistic courses.</summary>
        Public Shared Function CodigosArtisticos() As List(Of Integer)
            Return Artisticos.Values.SelectMany(Function(c) c).ToList()
        End Function

        ''' <summary>The internal codes of the artistic courses of common plans.</summary>
        Public Shared Function CodigosArtisticosComuns() As List(Of Integer)
            Return ArtisticosComuns.Values.SelectMany(Function(c) c).ToList()
        End Function

        ''' <summary>"CH" (scientific-humanistic), "A" (artistic) or "T" (any other secondary
        ''' course, technological) for an internal course code.</summary>
        Public Shared Function TipoDoCurso(codigoInterno As Integer) As String
            If CodigosCientificoHumanisticos().Contains(codigoInterno) Then Return "CH"
            If CodigosArtisticos().Contains(codigoInterno) OrElse CodigosArtisticosComuns().Contains(codigoInterno) Then Return "A"
            Return "T"
        End Function

        ''' <summary>The MISI course code of an internal course code: the mapped code for
        ''' scientific-humanistic and artistic courses, the internal code itself otherwise.</summary>
        Public Shared Function CodigoMISI(codigoInterno As Integer) As Integer
            For Each tabela In {CientificoHumanisticos, Artisticos, ArtisticosComuns}
                For Each par In tabela
                    If par.Value.Contains(codigoInterno) Then Return par.Key
                Next
            Next
            Return codigoInterno
        End Function

    End Class

    ''' <summary>MISI data of secondary-education enrolments and classes.</summary>
    Public Class MISIService

        ''' <summary>
        ''' The final situation of secondary enrolment idMatricula for the end of the school year,
        ''' from its outcome text (Matricula.TransitaExtenso): "Transita" 2, "Não Transita" 3,
        ''' "Aprovado"/"Concluiu" 4, "Não Aprovado"/"Não Concluiu" 5, "Certificado Escolar" 12,
        ''' "Em Proc. Avaliação" 10; any other text 5 in the last year of the course (year 16)
        ''' and 3 before it. The date is dataFimAnoLectivo.
        ''' </summary>
        Public Function VerificaSituacaoAluno(idMatricula As Integer, dataFimAnoLectivo As Date) As DALDTOs.DTOSituacaoAlunoMISI
            Dim dt = SQL.Q(BdItem.EnsinoBasico, "SELECT " & BAS.Matricula.Columns.TransitaExtenso & " AS Texto, " & BAS.Matricula.Columns.Fk_Nivel & " AS Ano FROM " &
                           BAS.Matricula.Schema.TableName & " WHERE " & BAS.Matricula.Columns.Pk_Matricula & " = @matricula", SQL.Parameter("matricula", idMatricula))
            Dim texto = ""
            Dim ano = 0
            If dt.Rows.Count > 0 Then
                texto = DadosDaConsulta.Texto(dt.Rows(0)("Texto")).Trim().ToUpperInvariant()
                ano = DadosDaConsulta.Inteiro(dt.Rows(0)("Ano"))
            End If
            Dim codigo As Integer
            Select Case texto
                Case "TRANSITA" : codigo = 2
                Case "NÃO TRANSITA" : codigo = 3
                Case "APROVADO", "CONCLUIU" : codigo = 4
                Case "NÃO APROVADO", "NÃO CONCLUIU" : codigo = 5
                Case "CERTIFICADO ESCOLAR" : codigo = 12
                Case "EM PROC. AVALIAÇÃO" : codigo = 10
                Case Else : codigo = If(ano = 16, 5, 3)
            End Select
            Return New DALDTOs.DTOSituacaoAlunoMISI With {.CodigoSituacaoMISI = codigo, .DataSituacao = dataFimAnoLectivo}
        End Function

        ''' <summary>The classes of enrolment idMatricula: its own class (main) first, then the
        ''' other classes in which it has subjects (partial enrolments), by id.</summary>
        Public Function DaListaTurmasDaMatricula(idMatricula As Integer) As List(Of DALDTOs.DTOTurmasDaMatriculaMISI)
            Dim principalDt = SQL.Q(BdItem.EnsinoBasico, "SELECT " & BAS.Matricula.Columns.Fk_Turma & " AS Turma FROM " & BAS.Matricula.Schema.TableName &
                                    " WHERE " & BAS.Matricula.Columns.Pk_Matricula & " = @matricula", SQL.Parameter("matricula", idMatricula))
            Dim resultado As New List(Of DALDTOs.DTOTurmasDaMatriculaMISI)
            If principalDt.Rows.Count = 0 Then Return resultado
            Dim principal = DadosDaConsulta.Inteiro(principalDt.Rows(0)("Turma"))
            If principal <> 0 Then resultado.Add(New DALDTOs.DTOTurmasDaMatriculaMISI With {.FK_Turma = principal, .Turma_Principal = True})

            Dim lm = BAS.LinhaMatricula.Schema.TableName
            Dim ot = BAS.OfertaTurno.Schema.TableName
            Dim oc = BAS.OfertaCurricular.Schema.TableName
            Dim outras = SQL.Q(BdItem.EnsinoBasico,
                "SELECT DISTINCT oc." & BAS.OfertaCurricular.Columns.Fk_Turma & " AS Turma FROM " & lm & " lm" &
                " JOIN " & ot & " ot ON ot." & BAS.OfertaTurno.Columns.Pk_OfertaTurno & " = lm." & BAS.LinhaMatricula.Fk_OfertaTurnoColumn.ColumnName &
                " JOIN " & oc & " oc ON oc." & BAS.OfertaCurricular.Columns.Pk_OfertaCurricular & " = ot." & BAS.OfertaTurno.Fk_OfertaCurricularColumn.ColumnName &
                " WHERE lm." & BAS.LinhaMatricula.Columns.Fk_Matricula & " = @matricula ORDER BY oc." & BAS.OfertaCurricular.Columns.Fk_Turma,
                SQL.Parameter("matricula", idMatricula))
            For Each r As DataRow In outras.Rows
                Dim turma = DadosDaConsulta.Inteiro(r("Turma"))
                If turma = 0 OrElse turma = principal Then Continue For
                resultado.Add(New DALDTOs.DTOTurmasDaMatriculaMISI With {.FK_Turma = turma, .Turma_Principal = False})
            Next
            Return resultado
        End Function

        ''' <summary>The kind ("CH", "T" or "A") and MISI code of the secondary course taught in
        ''' class idTurma (basic-education database), from the internal code (Codigo_Interno) of
        ''' the course of the class's curricular offer. A class without a course gives kind "" and
        ''' code "".</summary>
        Public Function DaTipoDoCursoECodigoMisiPelaTurma(idTurma As Integer) As DALDTOs.DTOCursosMisi
            Dim oc = BAS.OfertaCurricular.Schema.TableName
            Dim mc = BAS.MatrizCurricular.Schema.TableName
            Dim c = BAS.Curso.Schema.TableName
            Dim dt = SQL.Q(BdItem.EnsinoBasico,
                "SELECT c." & BAS.Curso.Columns.Codigo_Interno & " AS Codigo, COUNT(*) AS N FROM " & oc & " oc" &
                " JOIN " & mc & " mc ON mc." & BAS.MatrizCurricular.Columns.Pk_MatrizCurricular & " = oc." & BAS.OfertaCurricular.Columns.Fk_MatrizCurricular &
                " JOIN " & c & " c ON c." & BAS.Curso.Columns.Pk_Curso & " = mc." & BAS.MatrizCurricular.Fk_CursoColumn.ColumnName &
                " WHERE oc." & BAS.OfertaCurricular.Columns.Fk_Turma & " = @turma GROUP BY c." & BAS.Curso.Columns.Codigo_Interno &
                " ORDER BY COUNT(*) DESC, c." & BAS.Curso.Columns.Codigo_Interno, SQL.Parameter("turma", idTurma))
            If dt.Rows.Count = 0 Then Return New DALDTOs.DTOCursosMisi With {.TipoCurso = "", .codigoCursoMISI = ""}
            Dim codigo = DadosDaConsulta.Inteiro(dt.Rows(0)("Codigo"))
            Return New DALDTOs.DTOCursosMisi With {
                .TipoCurso = CodigosCursoSecundario.TipoDoCurso(codigo),
                .codigoCursoMISI = CodigosCursoSecundario.CodigoMISI(codigo).ToString()}
        End Function

        ''' <summary>The kind ("CH", "T" or "A") of the course of recurrent-education class
        ''' idTurma (recurrent database), from its course's internal code; "" when the class has
        ''' no course.</summary>
        Public Function DaTipoDoCursoPelaTurma_Recorrente(idTurma As Integer) As String
            Dim dt = SQL.Q(BdItem.InovarRecorrente,
                "SELECT c.Codigo_Interno AS Codigo, COUNT(*) AS N FROM " & InovarRecorrenteDAL.DAL.OfertaCurricular.Schema.TableName & " oc" &
                " JOIN " & InovarRecorrenteDAL.DAL.MatrizCurricular.Schema.TableName & " mc ON mc." & InovarRecorrenteDAL.DAL.MatrizCurricular.Columns.Pk_MatrizCurricular &
                " = oc." & InovarRecorrenteDAL.DAL.OfertaCurricular.Columns.Fk_MatrizCurricular &
                " JOIN " & InovarRecorrenteDAL.DAL.Curso.Schema.TableName & " c ON c." & InovarRecorrenteDAL.DAL.Curso.Columns.Pk_Curso & " = mc." & InovarRecorrenteDAL.DAL.MatrizCurricular.Columns.Fk_Curso &
                " WHERE oc." & InovarRecorrenteDAL.DAL.OfertaCurricular.Columns.Fk_Turma & " = @turma GROUP BY c.Codigo_Interno ORDER BY COUNT(*) DESC, c.Codigo_Interno",
                SQL.Parameter("turma", idTurma))
            If dt.Rows.Count = 0 Then Return ""
            Return CodigosCursoSecundario.TipoDoCurso(DadosDaConsulta.Inteiro(dt.Rows(0)("Codigo")))
        End Function

    End Class

End Namespace
