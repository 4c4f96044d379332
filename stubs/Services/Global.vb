' Stand-in for the host's services of InovarServices.GLOBAL_ (MISIService, MISI.CursoArtistico); UtilService is in Util.vb.
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports BAS = InovarDal.DALENSINOBASICO

Namespace InovarServices.GLOBAL_

    ''' <summary>
    ''' Holds GLOBAL_.MISIService. The class sits in a module so that a file importing both
    ''' InovarServices.GLOBAL_ and InovarServices.EnsinoSecundario (whose MISIService those files
    ''' mean) resolves MISIService to the secondary one, while InovarServices.GLOBAL_.MISIService
    ''' and files importing GLOBAL_ alone still reach this one.
    ''' </summary>
    Public Module MISIServiceModule

        ''' <summary>MISI preparation shared by every application: grouped classes and the MISI
        ''' discipline records of the classes.</summary>
        Public Class MISIService

            ''' <summary>
            ''' The grouped classes of the professional (profissional = True) or recurrent
            ''' (recorrente = True) courses of school year ano, from the grouping table
            ''' TurmaAgrupadaParaMISI. Key: the grouped (secondary) class id; value: {main class
            ''' id, main class's year id (Fk_Ano), main class's name (Designacao)} as text. Only
            ''' groupings whose both classes belong to ano are listed. Without the fourth argument,
            ''' recorrente is the opposite of profissional. idEscola (the installation's school,
            ''' always 1) does not filter: each application's database holds that school's classes.
            ''' </summary>
            Public Function DaListaTurmasAgrupadasParaExportacaoMISI(idEscola As Integer, ano As Integer, profissional As Boolean,
                                                                     Optional recorrente As Boolean? = Nothing) As Dictionary(Of Integer, List(Of String))
                Dim resultado As New Dictionary(Of Integer, List(Of String))
                Dim eRecorrente = If(recorrente.HasValue, recorrente.Value, Not profissional)
                If Not profissional AndAlso Not eRecorrente Then Return resultado

                ' The classes of the year in the application's own database.
                Dim bd = If(profissional, BdItem.EnsinoProfissional, BdItem.InovarRecorrente)
                Dim turmas As DataTable
                If profissional Then
                    turmas = SQL.Q(bd, "SELECT " & InovarProfissionalDAL.DAL.Turma.Columns.Pk_Turma & " AS Id, " & InovarProfissionalDAL.DAL.Turma.Columns.Fk_Ano & " AS Ano, " &
                                   InovarProfissionalDAL.DAL.Turma.Columns.Designacao & " AS Nome FROM " & InovarProfissionalDAL.DAL.Turma.Schema.TableName &
                                   " WHERE " & InovarProfissionalDAL.DAL.Turma.Columns.AnoLectivo & " = @ano", SQL.Parameter("ano", ano))
                Else
                    turmas = SQL.Q(bd, "SELECT " & InovarRecorrenteDAL.DAL.Turma.Columns.Pk_Turma & " AS Id, " & InovarRecorrenteDAL.DAL.Turma.Columns.Fk_Ano & " AS Ano, " &
                                   InovarRecorrenteDAL.DAL.Turma.Columns.Designacao & " AS Nome FROM " & InovarRecorrenteDAL.DAL.Turma.Schema.TableName &
                                   " WHERE " & InovarRecorrenteDAL.DAL.Turma.Columns.AnoLectivo & " = @ano", SQL.Parameter("ano", ano))
                End If
                Dim turmasDoAno As New Dictionary(Of Integer, DataRow)
                For Each r As DataRow In turmas.Rows
                    turmasDoAno(DadosDaConsulta.Inteiro(r("Id"))) = r
                Next

                ' The groupings flagged for that application (basic-education database).
                Dim flag = If(profissional, "Profissional", "Recorrente")
                Dim agrupamentos = SQL.Q(BdItem.EnsinoBasico,
                    "SELECT " & BAS.TurmaAgrupadaParaMISI.Columns.Fk_TurmaAgrupada & " AS Agrupada, " & BAS.TurmaAgrupadaParaMISI.Columns.Fk_TurmaPrincipal & " AS Principal" &
                    " FROM " & BAS.TurmaAgrupadaParaMISI.Schema.TableName & " WHERE ISNULL(" & flag & ", 0) <> 0", SQL.EmptyParam)
                For Each r As DataRow In agrupamentos.Rows
                    Dim agrupada = DadosDaConsulta.Inteiro(r("Agrupada"))
                    Dim principal = DadosDaConsulta.Inteiro(r("Principal"))
                    If agrupada = principal OrElse Not turmasDoAno.ContainsKey(agrupada) OrElse Not turmasDoAno.ContainsKey(principal) Then Continue For
                    Dim turmaPrincipal = turmasDoAno(principal)
                    resultado(agrupada) = New List(Of String) From {
                        principal.ToString(),
                        DadosDaConsulta.Inteiro(turmaPrincipal("Ano")).ToString(),
                        DadosDaConsulta.Texto(turmaPrincipal("Nome"))}
                Next
                Return resultado
            End Function

            ''' <summary>
            ''' Completes the MISI discipline records (DisciplinaTurmaMISI) of the classes of school
            ''' year ano before an export: every subject offered to a class (OfertaCurricular) that
            ''' has no record gets one for application aplicacao, with the MISI code and parameter
            ''' that the same curricular subject already has in another class, marked for export; a
            ''' subject with no known code gets code 0 and is not marked for export (so it is listed
            ''' for the school to code, and not exported without a code). origem names the caller
            ''' (it is not stored). Returns one entry per class that has subjects without a MISI
            ''' code. exportaProfissional does not change the check: professional subjects are coded
            ''' in their own application.
            ''' </summary>
            Public Function VerificaDisciplinasTurmaMISI(aplicacao As Integer, ano As Integer, origem As String, exportaProfissional As Boolean) As List(Of DALDTOs.DTOTurmasExportarMISI)
                Dim d = BAS.DisciplinaTurmaMISI.Schema.TableName
                Dim oc = BAS.OfertaCurricular.Schema.TableName
                Dim t = BAS.Turma.Schema.TableName

                ' Offers of the year's classes without a record.
                Dim emFalta = SQL.Q(BdItem.EnsinoBasico,
                    "SELECT DISTINCT oc." & BAS.OfertaCurricular.Columns.Fk_Turma & " AS Turma, oc." & BAS.OfertaCurricular.Columns.Fk_MatrizCurricular & " AS Matriz, t." & BAS.Turma.Columns.Fk_Ano & " AS Ano" &
                    " FROM " & oc & " oc JOIN " & t & " t ON t." & BAS.Turma.Columns.Pk_Turma & " = oc." & BAS.OfertaCurricular.Columns.Fk_Turma &
                    " WHERE t." & BAS.Turma.Columns.AnoLectivo & " = @ano AND NOT EXISTS (SELECT 1 FROM " & d & " d WHERE d." & BAS.DisciplinaTurmaMISI.Columns.Fk_Turma & " = oc." & BAS.OfertaCurricular.Columns.Fk_Turma &
                    " AND d." & BAS.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular & " = oc." & BAS.OfertaCurricular.Columns.Fk_MatrizCurricular & ")",
                    SQL.Parameter("ano", ano))

                For Each r As DataRow In emFalta.Rows
                    Dim matriz = DadosDaConsulta.Inteiro(r("Matriz"))
                    ' The code the same subject has elsewhere, if any.
                    Dim existente = SQL.Q(BdItem.EnsinoBasico,
                        "SELECT " & BAS.DisciplinaTurmaMISI.Columns.CodigoMISI & " AS Codigo, " & BAS.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI & " AS Parametro FROM " & d &
                        " WHERE " & BAS.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular & " = @matriz AND ISNULL(" & BAS.DisciplinaTurmaMISI.Columns.CodigoMISI & ", 0) <> 0" &
                        " ORDER BY " & BAS.DisciplinaTurmaMISI.Columns.Fk_Turma & " DESC", SQL.Parameter("matriz", matriz))
                    Dim codigo As Object = 0
                    Dim parametro = ""
                    Dim exportar = 0
                    If existente.Rows.Count > 0 Then
                        codigo = existente.Rows(0)("Codigo")
                        parametro = DadosDaConsulta.Texto(existente.Rows(0)("Parametro"))
                        exportar = 1
                    End If
                    SQL.Q(BdItem.EnsinoBasico,
                          "INSERT INTO " & d & " (" & BAS.DisciplinaTurmaMISI.Columns.Fk_Turma & ", " & BAS.DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular & ", " &
                          BAS.DisciplinaTurmaMISI.Fk_NivelColumn.ColumnName & ", " & BAS.DisciplinaTurmaMISI.Columns.CodigoMISI & ", " & BAS.DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI & ", " &
                          BAS.DisciplinaTurmaMISI.Columns.ExportarParaMISI & ", " & BAS.DisciplinaTurmaMISI.Columns.AppItem & ") VALUES (@turma, @matriz, @nivel, @codigo, @parametro, @exportar, @aplicacao)",
                          SQL.Parameter("turma", DadosDaConsulta.Inteiro(r("Turma"))), SQL.Parameter("matriz", matriz), SQL.Parameter("nivel", DadosDaConsulta.Inteiro(r("Ano"))),
                          SQL.Parameter("codigo", codigo), SQL.Parameter("parametro", parametro), SQL.Parameter("exportar", exportar), SQL.Parameter("aplicacao", aplicacao))
                Next

                ' Classes that have subjects without a code.
                Dim semCodigo = SQL.Q(BdItem.EnsinoBasico,
                    "SELECT DISTINCT t." & BAS.Turma.Columns.Pk_Turma & " AS Turma FROM " & t & " t JOIN " & d & " d ON d." & BAS.DisciplinaTurmaMISI.Columns.Fk_Turma & " = t." & BAS.Turma.Columns.Pk_Turma &
                    " WHERE t." & BAS.Turma.Columns.AnoLectivo & " = @ano AND ISNULL(d." & BAS.DisciplinaTurmaMISI.Columns.CodigoMISI & ", 0) = 0",
                    SQL.Parameter("ano", ano))
                Dim resultado As New List(Of DALDTOs.DTOTurmasExportarMISI)
                For Each r As DataRow In semCodigo.Rows
                    resultado.Add(New DALDTOs.DTOTurmasExportarMISI())
                Next
                Return resultado
            End Function

        End Class

    End Module

End Namespace

Namespace InovarServices.GLOBAL_

    ''' <summary>MISI codes of the final situation of an enrolment in a course.</summary>
    Public Enum ListaCodigosMISISituacaoFinalCurso As Integer
        ''' <summary>Completed the course (code 4).</summary>
        Concluido = 4
    End Enum

    ''' <summary>The situation codes of an enrolment as the MISI services return them (field 0 of
    ''' the "code#date#..." situation text).</summary>
    Public Enum ListaSituacoesMatriculaEnum As Integer
        Ativo = 1
        Anulada = 6
        Desistente = 7
        RegistoTransferidoPara = 8
        Transferido = 9
        Conclui_Curso = 10
        Excluido_Faltas = 11
        Erro_Internet = 15
    End Enum

End Namespace

Namespace InovarServices.GLOBAL_.MISI

    ''' <summary>The artistic courses (music, dance, ...) of basic education as MISI codes them:
    ''' the mapping DALMISI.CursosArtisticos_CodigoMISI gives each artistic class its MISI course
    ''' code.</summary>
    Public Class CursoArtistico

        ''' <summary>One MISI artistic course.</summary>
        Public Class CursoArtisticoDetalhes
            ''' <summary>The MISI course code (7 = music in articulated regime).</summary>
            Public Property CodCurso As Integer
            ''' <summary>The classes of the school mapped to this course (for GetCursos), or the
            ''' class asked for (for GetCursoDaTurma).</summary>
            Public Property Turmas As New List(Of Integer)
        End Class

        ''' <summary>The artistic course of class idTurma. A class with no mapping gives a course
        ''' with CodCurso 0 (as an unloaded record reads).</summary>
        Public Function GetCursoDaTurma(idTurma As Integer) As CursoArtisticoDetalhes
            Dim registo As New InovarDal.DALMISI.CursosArtisticos_CodigoMISI(InovarDal.DALMISI.CursosArtisticos_CodigoMISI.Columns.Fk_Turma, idTurma)
            Dim curso As New CursoArtisticoDetalhes With {.CodCurso = DadosDaConsulta.Inteiro(registo.CodCurso)}
            curso.Turmas.Add(idTurma)
            Return curso
        End Function

        ''' <summary>The artistic courses taught in school year ano: one entry per MISI course code
        ''' mapped to a class of that year, with those classes, ordered by code.</summary>
        Public Function GetCursos(ano As Integer) As List(Of CursoArtisticoDetalhes)
            Dim turmasDoAno As New HashSet(Of Integer)
            For Each r As DataRow In SQL.Q(BdItem.EnsinoBasico, "SELECT " & BAS.Turma.Columns.Pk_Turma & " AS Id FROM " & BAS.Turma.Schema.TableName &
                                           " WHERE " & BAS.Turma.Columns.AnoLectivo & " = @ano", SQL.Parameter("ano", ano)).Rows
                turmasDoAno.Add(DadosDaConsulta.Inteiro(r("Id")))
            Next
            Dim mapa = SQL.Q(BdItem.MISI, "SELECT " & InovarDal.DALMISI.CursosArtisticos_CodigoMISI.Columns.Fk_Turma & " AS Turma, CodCurso FROM " &
                             InovarDal.DALMISI.CursosArtisticos_CodigoMISI.Schema.TableName, SQL.EmptyParam)
            Dim porCodigo As New SortedDictionary(Of Integer, CursoArtisticoDetalhes)
            For Each r As DataRow In mapa.Rows
                Dim turma = DadosDaConsulta.Inteiro(r("Turma"))
                If Not turmasDoAno.Contains(turma) Then Continue For
                Dim codigo = DadosDaConsulta.Inteiro(r("CodCurso"))
                If Not porCodigo.ContainsKey(codigo) Then porCodigo(codigo) = New CursoArtisticoDetalhes With {.CodCurso = codigo}
                porCodigo(codigo).Turmas.Add(turma)
            Next
            Return porCodigo.Values.ToList()
        End Function

    End Class

End Namespace

Namespace InovarServices

    ''' <summary>Reading values of query rows (not part of the host's API).</summary>
    Friend Module DadosDaConsulta

        Public Function Inteiro(valor As Object) As Integer
            Return GLOBAL_.UtilService.CInteger(valor)
        End Function

        Public Function Texto(valor As Object) As String
            If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return ""
            Return Convert.ToString(valor, Globalization.CultureInfo.CurrentCulture)
        End Function

        Public Function Booleano(valor As Object) As Boolean
            If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return False
            If TypeOf valor Is Boolean Then Return CBool(valor)
            Dim texto = Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture).Trim()
            If String.Equals(texto, "true", StringComparison.OrdinalIgnoreCase) Then Return True
            Return GLOBAL_.UtilService.CDouble(valor) <> 0
        End Function

        Public Function Data(valor As Object) As Date?
            If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return Nothing
            Dim d = GLOBAL_.UtilService.CDateMinha(valor)
            If d = Nothing Then Return Nothing
            Return d
        End Function

        ''' <summary>A number from a grade text ("14", "14,5", "135"); Nothing when the text is not
        ''' a number or is negative (-1 and -2 mark missing exams).</summary>
        Public Function Nota(valor As Object) As Double?
            If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return Nothing
            Dim texto = Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture).Trim().Replace(",", ".")
            Dim d As Double
            If texto = "" OrElse Not Double.TryParse(texto, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return Nothing
            If d < 0 Then Return Nothing
            Return d
        End Function

    End Module

End Namespace
