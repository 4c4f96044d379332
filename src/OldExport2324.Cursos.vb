' Builds the XML fragments that describe a student's enrolment in the export. Matricula_DecLei357
' assembles a complete InformacaoEscolar block for one DL357 enrolment. It reads the enrolment
' record, picks a situation code and annotation date, and asks InscricaoTurmaDecLei357 for class
' subscriptions from moment 2 onward. It takes the regime block from RegularDecLei357. The other
' functions each return an EnsinoMatricula element for one kind of course. They do this either by
' mapping internal year IDs to cycle and year numbers or by reading the course type and code from
' the MISI, class or artistic-course services. Child elements appear in the order in which they
' are passed to each XElement constructor.
Imports InovarServices
Imports System
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.xml.Linq
Imports InovarServices.UtilXML
Imports SubSonic
Imports InovarServices.GLOBAL_
Imports InovarServices.GLOBAL_.ConstantesGlobais
Imports InovarDal
Imports InovarServices.EnsinoBasico
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections.Lists

Partial Public Class OldExport2324

    ''' <summary>
    ''' Returns the InformacaoEscolar element for one DL357 enrolment. DataMaxima is a date string
    ''' that is later parsed with CDate and limits the period subscriptions. DataLimiteMomentoZero
    ''' is used as the situation date only when the enrolment record has no enrolment date and no
    ''' final course date.
    ''' </summary>
    Public Function Matricula_DecLei357(ByVal MomentoExportacao As Integer, ByVal CodigoEscola As String, ByVal AnoLectivo As Integer, ByVal IDMatricula As Integer, ByVal IDModalidade As Integer, CodigoTurmaMisi As String, ByVal DataMaxima As String, ByVal DataLimiteMomentoZero As String) As XElement

        ' Each DL357 block reports exactly one enrolment, so this count is never changed.
        Dim NumeroMatriculas As Integer = 1
        Dim InformacaoEscolar As XElement

        Dim dataSitActual As String = ""

        'Tratamento para data do momento
        Select Case MomentoExportacao
            ' At moment 4 the caller's DataMaxima is replaced by 31 July of the year after
            ' AnoLectivo. For example, AnoLectivo 2023 gives 31-07-2024, converted back to a
            ' string so that CDate can parse it again further down. Moments 2 and 3 keep the value
            ' passed in.
            Case 4
                DataMaxima = CStr(GLOBAL_.UtilService.CDateMinha("31-07-" & (AnoLectivo + 1)))

            Case 2

            Case 3

        End Select

        ' Tipos de informação
        Dim TipoInformacaoEscolar As XElement = Nothing
        Dim InformacaoEscolarFutura As XElement = Nothing
        ' Situation code 1 is sent while the course has no final date. The block below replaces it
        ' with 4 or 5 once the course has ended.
        Dim TipoInformacaoAEnviar As Integer = 1

        Dim matrDec357 As New InovarDal.DALENSINOBASICO.MatriculaDecLei357(IDMatricula)
        ' The enrolment date is formatted as dd-mm-yyyy with zero padding, for example 05-09-2023.
        If matrDec357.DataMatriculaHasValue Then
            dataSitActual = matrDec357.DataMatricula.To_ddmmyyyy_ZeroPadded
        End If

        ' An empty string here means the record had no enrolment date, so the moment-zero limit
        ' date becomes the annotation date.
        If dataSitActual = "" Then dataSitActual = DataLimiteMomentoZero

        ' A final course date takes precedence over the enrolment date. The code becomes 4 only
        ' when Aprovado is set and true. Both an explicit false and a missing value give 5. For
        ' example, a course ending on 30-06-2024 with Aprovado unset is sent as 5 dated
        ' 30-06-2024.
        If matrDec357.DataFinalCursoHasValue Then

            dataSitActual = matrDec357.DataFinalCurso.To_ddmmyyyy_ZeroPadded

            If matrDec357.AprovadoHasValue Then
                ' IIf evaluates both constants and returns an Object that is converted back to
                ' Integer on assignment.
                TipoInformacaoAEnviar = IIf(matrDec357.Aprovado, 4, 5)
            Else
                TipoInformacaoAEnviar = 5

            End If

        End If


        ' The situation code is written as the element text and the chosen date as the
        ' DataAnotacao attribute, after it passes through UtilXml.FormataData.
        TipoInformacaoEscolar = New XElement("SituacaoActual",
                                   New XAttribute("DataAnotacao", UtilXml.FormataData(dataSitActual)),
                                   TipoInformacaoAEnviar
                                   )

        ' This is always filled by RegularDecLei357 from IDModalidade before InformacaoEscolar is
        ' built.
        Dim RegularEscolar As XElement = Nothing
        ' At moments 2 to 4 the class is listed with the subjects and grades of period P1 to P3.
        Dim InscricoesEM As List(Of XElement) = If(MomentoExportacao >= 2, InscricaoTurmaDecLei357(IDMatricula, CDate(DataMaxima), "P" & (MomentoExportacao - 1), CodigoTurmaMisi), Nothing)


        'tipo de regime C1
        RegularEscolar = RegularDecLei357(IDModalidade)


        ' LINQ to XML skips Nothing content, so InformacaoEscolarFutura adds nothing, and
        ' InscricaoTurmas is empty at moments 0 and 1. Children are written in the order listed.
        InformacaoEscolar = _
            New XElement("InformacaoEscolar",
                         New XElement("Escola", CodigoEscola),
                         RegularEscolar,
                         New XElement("NumeroMatriculas", NumeroMatriculas),
                         TipoInformacaoEscolar,
                         InformacaoEscolarFutura,
                         New XElement("TrabEstudante", UtilXml.ConvertBooleanParaTexto(False)),
                         New XElement("BeneficiarioSASE", "0"),
                         New XElement("NecessidadesEspeciais", New XAttribute("ReduzTurma", "2"), UtilXml.ConvertBooleanParaTexto(False)),
                         New XElement("CurriculoAlternativo", UtilXml.ConvertBooleanParaTexto(False)),
                         New XElement("AEC", "false"),
                         New XElement("InscricaoTurmas", InscricoesEM)
                         )

        Return InformacaoEscolar

    End Function

    'TRATAMENTOS ENSINO, REGIME E ANO/TURMA
    Public Function RegularPre() As XElement

        ' Takes no input: every pre-school enrolment produces the same empty PreEscolar marker
        ' inside EnsinoMatricula.
        Return _
               New XElement("EnsinoMatricula",
                            New XElement(("PreEscolar")))
    End Function

    ''' <summary>
    ''' Converts an internal year ID into a basic-education cycle and year. IDs 5 to 13 cover years
    ''' 1 to 9, and each year number is the ID minus 4. For example, ID 9 gives cycle 2, year 5, and
    ''' ID 12 gives cycle 3, year 8.
    ''' </summary>
    Public Function RegularEB(IDAno As Integer) As XElement

        'C_5.1.5 – Nível Ensino/Ciclo/Ano
        Dim Ciclo As Integer = Nothing
        Dim Ano As Integer = Nothing

        ' An ID outside 5 to 13 matches no case, so both values stay 0 and the element is still
        ' written with CicloEB and AnoEB set to 0.
        Select Case IDAno

            Case 5 'PrimeiroAno
                Ciclo = 1
                Ano = 1
            Case 6 'SegundoAno
                Ciclo = 1
                Ano = 2
            Case 7 'TerceiroAno
                Ciclo = 1
                Ano = 3
            Case 8 'QuartoAno
                Ciclo = 1
                Ano = 4

            Case 9 'QuintoAno
                Ciclo = 2
                Ano = 5
            Case 10 'SextoAno
                Ciclo = 2
                Ano = 6


            Case 11 'SetimoAno
                Ciclo = 3
                Ano = 7
            Case 12 'OitavoAno
                Ciclo = 3
                Ano = 8
            Case 13 'NonoAno
                Ciclo = 3
                Ano = 9
        End Select

        Return _
              New XElement("EnsinoMatricula",
                           New XElement("Basico",
                                        New XElement("RegularEB",
                                            New XElement("CicloEB", Ciclo),
                                            New XElement("AnoEB", Ano))))
    End Function

    ''' <summary>
    ''' Looks up the course type and MISI course code for the initial class, then maps the year ID
    ''' to the secondary year number: 14 gives 10, 15 gives 11 and 16 gives 12. Any other ID leaves
    ''' the year at 0.
    ''' </summary>
    Public Function RegularSecundario(IDAno As Integer, IDTurmaInicial As Integer, ByVal IDMatricula As Integer, ByVal DataMomento As Date) As XElement


        Dim Ano As Integer = Nothing
        Dim elementoSecundario As XElement = Nothing
        Dim servicoSecundario As New InovarServices.EnsinoSecundario.MISIService
        Dim DadosTurma As InovarServices.DALDTOs.DTOCursosMisi = Nothing

        ' With only a Case Else branch, the lookup and the year mapping run for every class ID.
        Select Case IDTurmaInicial

            Case Else
                DadosTurma = servicoSecundario.DaTipoDoCursoECodigoMisiPelaTurma(IDTurmaInicial)

                Select Case IDAno
                    Case 14
                        Ano = 10

                    Case 15
                        Ano = 11

                    Case 16
                        Ano = 12

                End Select

        End Select

        ' The course type selects the child element: CH, T and A give RegularCH,
        ' RegularTecnologico and Artistico. Any other type leaves elementoSecundario as Nothing,
        ' so Secundario is written with no child.
        Select Case DadosTurma.TipoCurso

            Case "CH" 'Cientifico-Humanistico


                elementoSecundario =
                    New XElement("RegularCH",
                                 New XElement("Ano", Ano),
                                 New XElement("Curso", DadosTurma.codigoCursoMISI)
                                 )

            Case "T" 'Tecnologico
                elementoSecundario =
                    New XElement("RegularTecnologico",
                                 New XElement("Ano", Ano),
                                 New XElement("Curso", DadosTurma.codigoCursoMISI)
                                 )

            ' Unlike the other two branches, the artistic element puts Modalidade before Ano and
            ' Curso.
            Case "A"

                'Alteração para indicar Apenas Musica, não estavam preparados para trabalhar com outras modalidades como a Dança

                '<Modalidade>1</Modalidade>   'Musica
                '<Modalidade>2</Modalidade>   'Dança
                elementoSecundario =
                    New XElement("Artistico",
                                 New XElement("Modalidade", "1"),
                                 New XElement("Ano", Ano),
                                 New XElement("Curso", DadosTurma.codigoCursoMISI)
                                 )
        End Select

        Return _
               New XElement("EnsinoMatricula",
                            New XElement("Secundario", elementoSecundario))
    End Function

    ''' <summary>
    ''' The service returns a list whose first item is the CEF type and whose second is the course
    ''' code. A list with fewer than two items makes the indexing throw.
    ''' </summary>
    Public Function RegularCEF(IDTurma As Integer, IDAno As Integer) As XElement
        Dim TipoCEF As Integer = 0
        Dim CursoCEF As Integer = 0
        Dim resultadoCEF As XElement = Nothing

        Dim res As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_CEF(IDTurma)
        TipoCEF = res(0)    'Tipo:
        CursoCEF = res(1)   'Curso

        ' Year IDs 42 to 45 are reported as secondary CEF. Every other ID, including ones never
        ' seen before, is reported as basic-education CEFEB with the same type and course.
        Select Case IDAno
            Case 42, 43, 44, 45
                resultadoCEF =
                        New XElement("EnsinoMatricula",
                                     New XElement("Secundario",
                                                  New XElement("CEF",
                                                               New XElement("Tipo", TipoCEF),
                                                               New XElement("Curso", CursoCEF))))
            Case Else
                resultadoCEF =
                        New XElement("EnsinoMatricula",
                                     New XElement("Basico",
                                                  New XElement("CEFEB",
                                                               New XElement("Tipo", TipoCEF),
                                                               New XElement("Curso", CursoCEF))))
        End Select

        Return resultadoCEF
    End Function

    ''' <summary>
    ''' Builds a secondary CEF element from the vocational type and course of the class. It is
    ''' reached through RegularVocacional, which queries the same service a second time before
    ''' calling it.
    ''' </summary>
    Public Function SecVocacional(IDTurma As Integer, IDAno As Integer) As XElement
        Dim TipoVocacional As Integer = 0
        Dim CursoVocacional As Integer = 0

        Dim res As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_Vocacional(IDTurma)
        TipoVocacional = res(0) 'Tipo | 
        CursoVocacional = res(1) 'Curso | 
        Return _
            New XElement("EnsinoMatricula",
                         New XElement("Secundario",
                                      New XElement("CEF",
                                                   New XElement("Tipo", TipoVocacional),
                                                   New XElement("Curso", CursoVocacional))))
    End Function

    ''' <summary>
    ''' Vocational types 5, 6 and 8 are treated as secondary and handed to SecVocacional. For
    ''' example, type 6 yields Secundario/CEF. Every other type yields Basico/CEFEB, with the type
    ''' and course read from the first query.
    ''' </summary>
    Public Function RegularVocacional(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement
        Dim TipoCurso As Integer = 0
        Dim CursoECV As Integer = 0

        Dim res As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_Vocacional(IDTurma)

        TipoCurso = res(0) 'Tipo | 
        If IsIn(TipoCurso, 5, 6, 8) Then
            Return SecVocacional(IDTurma, IDAno)
        End If

        CursoECV = res(1) 'Curso | 
        Return _
              New XElement("EnsinoMatricula",
                                   New XElement("Basico",
                                                New XElement("CEFEB",
                                                             New XElement("Tipo", TipoCurso),
                                                             New XElement("Curso", CursoECV))))
    End Function

    ''' <summary>
    ''' The cycle comes either from the year of the enrolment or, when that year ID is 0, from the
    ''' class. An Integer compared with Nothing is compared with 0.
    ''' </summary>
    Public Function RegularPIEFEB(ByVal IDTurma As Integer, ByVal idAnoNaTurmaMatricula As Integer) As XElement

        Dim svc As New InovarServices.EnsinoBasico.TurmaServiceNovoLayout

        Dim niveis As Dictionary(Of InovarServices.EnsinoBasico.NivelEnsino, Boolean)

        If idAnoNaTurmaMatricula <> Nothing Then
            niveis = svc.VerificaNivelPeloAno(idAnoNaTurmaMatricula)
        Else
            niveis = svc.VerificaAnoTurmaPelaTurma(IDTurma)
        End If

        ' The first cycle whose flag is true wins, checked from first to third. If none is true,
        ' CicloEB is written as 0. The dictionary must contain every key that the chain reaches,
        ' or the indexer throws.
        Dim cic As Integer = Nothing
        If niveis(InovarServices.EnsinoBasico.NivelEnsino.PrimeiroCiclo) = True Then
            cic = 1
        ElseIf niveis(InovarServices.EnsinoBasico.NivelEnsino.SegundoCiclo) = True Then
            cic = 2
        ElseIf niveis(InovarServices.EnsinoBasico.NivelEnsino.TerceiroCiclo) = True Then
            cic = 3
        End If

        Return _
               New XElement("EnsinoMatricula",
                                    New XElement("Basico",
                                                 New XElement("PIEFEB",
                                                              New XElement("CicloEB", cic))))
    End Function

    ''' <summary>
    ''' Professional courses count their own years: year ID 14 gives 1, 15 gives 2 and 16 gives 3.
    ''' Any other ID gives 0.
    ''' </summary>
    Public Function SecundarioProfissional(IDAno As Integer, CodCurso As Integer) As XElement
        Dim Ano As Integer = Nothing

        Select Case IDAno

            Case 14
                Ano = 1

            Case 15
                Ano = 2

            Case 16
                Ano = 3

        End Select

        ' Left converts the course code to text and keeps at most six characters. For example,
        ' 12345678 becomes 123456, and shorter codes pass through whole.
        Return _
              New XElement("EnsinoMatricula",
                                    New XElement("Secundario",
                                                New XElement("Profissional",
                                                             New XElement("Ano", Ano),
                                                             New XElement("Curso", Left(CodCurso, 6)))))

    End Function

    ''' <summary>
    ''' Writes the year, course and attendance regime exactly as given, with no mapping. The caller
    ''' supplies values already in export form.
    ''' </summary>
    Public Function SecundarioRecorrente(ByVal CodCurso As Integer, ByVal regime As Integer, ByVal ano As Integer) As XElement


        Return _
            New XElement("EnsinoMatricula",
                                New XElement("Secundario",
                                             New XElement("Recorrente",
                                                            New XElement("Ano", ano),
                                                          New XElement("Rec_Curso", CodCurso),
                                                          New XElement("RegimeFrequencia", regime))))

    End Function

    ''' <summary>
    ''' A course type of 99 is sent as secondary EFA with TipoEFA fixed at 1. Any other type is sent
    ''' as basic-education EFAEB with the type read from the service. For example, type 3 with
    ''' course 500 gives Basico/EFAEB/TipoEFA 3/Curso 500.
    ''' </summary>
    Public Function RegularEFA(IDTurma As Integer) As XElement
        Dim TipoEFA As Integer = 0
        Dim CursoEFA As Integer = 0
        Dim resultadoEFA As XElement = Nothing

        'Para exportar a partir de 2122. Neste caso as turmas EFA dos cursos profissionais têm de ser exportadas como sendo EFA Secundário.
        'Ao carregar nas bases de dados de 2021 sobreescreveram com tipo 99.
        Dim res As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_EFA(IDTurma)

        TipoEFA = res(0) 'Tipo |
        CursoEFA = res(1) 'Curso|

        If res(0) = 99 Then
            resultadoEFA =
            New XElement("EnsinoMatricula",
                         New XElement("Secundario",
                                      New XElement("EFA",
                                                   New XElement("TipoEFA", "1"),
                                                   New XElement("Curso", CursoEFA))))
        Else
            resultadoEFA =
            New XElement("EnsinoMatricula",
                         New XElement("Basico",
                                      New XElement("EFAEB",
                                                   New XElement("TipoEFA", TipoEFA),
                                                   New XElement("Curso", CursoEFA))))

        End If

        Return resultadoEFA
    End Function

    ''' <summary>
    ''' Wraps the modality passed in by Matricula_DecLei357 in the Secundario/DL357 structure
    ''' without validating it.
    ''' </summary>
    Public Function RegularDecLei357(Modalidade As Integer) As XElement


        Return _
            New XElement("EnsinoMatricula",
                         New XElement("Secundario",
                                      New XElement("DL357",
                                                   New XElement("Modalidade", Modalidade))))
    End Function

    ''' <summary>
    ''' Loads the enrolment to reach its class and year. It takes the artistic course of the class
    ''' and derives the basic-education cycle from the year through the class service.
    ''' </summary>
    Public Function RegularEBEnsinoArticuladoIntegrado(pkMatricula As Integer) As XElement

        Dim cursosArtisticosService As New GLOBAL_.MISI.CursoArtistico
        Dim turmasService As New TurmaServiceNovoLayout

        Dim matricula As New DALENSINOBASICO.Matricula(pkMatricula)

        Dim cursoArtistico As GLOBAL_.MISI.CursoArtistico.CursoArtisticoDetalhes = cursosArtisticosService.GetCursoDaTurma(matricula.Fk_Turma)

        Dim niveis As System.Collections.Generic.Dictionary(Of NivelEnsino, Boolean) = turmasService.VerificaNivelPeloAno(matricula.Fk_Nivel)

        ' Uses the same first-true precedence as RegularPIEFEB. An enrolment year that matches no
        ' cycle leaves TipoCiclo at 0.
        Dim TipoCiclo As Integer = 0
        If niveis(NivelEnsino.PrimeiroCiclo) Then
            TipoCiclo = 1
        ElseIf niveis(NivelEnsino.SegundoCiclo) Then
            TipoCiclo = 2
        ElseIf niveis(NivelEnsino.TerceiroCiclo) Then
            TipoCiclo = 3
        End If

        Dim elementosEB As New List(Of XElement)

        ' Course code 7 is sent with Curso only. Every other course also carries cycle, year and
        ' regime, which come before Curso in the output.
        If Not cursoArtistico.CodCurso = 7 Then
            'Na versão 1718 esta parte foi retirada:
            elementosEB.Add(New XElement("CicloEB", TipoCiclo))  'Preenchimento dinâmico

            ' The year follows the same offset as RegularEB. For example, an enrolment year ID of
            ' 11 gives AnoEB 7.
            elementosEB.Add(New XElement("AnoEB", matricula.Fk_Nivel - 4))  'Preenchimento dinâmico

            ' The regime is always written as 1 whenever the cycle and year are written.
            elementosEB.Add(New XElement("Regime", "1"))
        End If

        elementosEB.Add(New XElement("Curso", cursoArtistico.CodCurso))

        Return New XElement("EnsinoMatricula",
                            New XElement("Basico",
                                         New XElement("ArtisticoEB",
                                                      elementosEB
                                                     )
                                        )
                           )
    End Function

End Class
