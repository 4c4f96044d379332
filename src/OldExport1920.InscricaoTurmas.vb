' Builds the XML fragments for one student's class enrolments and assessments, plus a
' basic-education artistic course block, as XElement values for an export. InscricaoTurmaEFA reads
' grades per discipline from EFAService, drops any dated after DataMaxima, and wraps them in a
' principal Turma element. RegularEBEnsinoArticuladoIntegrado loads the matricula and its class's
' course and returns an EnsinoMatricula/Basico/ArtisticoEB element. InscricaoTurma picks one of
' four branches from TipoAval and the programme flags, and takes its grade elements from
' Classificacoes, Classificacoes_FN and Classificacoes_EX. Every Turma_ID is cut to 32 characters,
' and the only outside state read is the SharedVars flags.
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports InovarServices.EnsinoBasico
Imports InovarServices.GLOBAL_
Imports InovarServices
Imports InovarServices.DALDTOs
Imports InovarServices.GLOBAL_.MatriculaService
Imports InovarServices.GLOBAL_.IniciarPassoService
Imports InovarServices.GLOBAL_.RegimeExclusividadeService
Imports InovarServices.GLOBAL_.CursoService
Imports InovarDal.DALENSINOBASICO
Imports InovarMais.Core.Extensions.Data
Imports System.Linq
Imports System.Reflection.Emit

Partial Public Class OldExport1920

    ''' <summary>
    ''' Returns a list that always holds exactly one principal Turma. For each distinct MISI
    ''' discipline code in ListaDisciplinas it builds two Classificacoes elements, one carrying the
    ''' grade and one with a blank grade for the EX block. If ListaDisciplinas is empty or TipoAval
    ''' is blank, Avaliacao is left empty.
    ''' </summary>
    Public Function InscricaoTurmaEFA(ByVal IDTurma As Integer, ByVal IDMatricula As Integer, ByVal DataMaxima As Date, ByVal TipoAval As String, ByVal CodigoTurmaMisi As String, ByVal ListaDisciplinas As List(Of DTODisciplinaProfessorTurmaMISI)) As List(Of XElement)

        'Obtem lista das disciplinas associadas com o aluno e turma
        Dim EFAService_ As New EducacaoFormacaoAdultos.EFAService
        Dim retorno As New List(Of XElement)
        Dim ListaDisciplinasClassifcacoesFaltas As List(Of XElement) = New List(Of XElement)
        Dim ListaDisciplinasClassifcacoesEX As List(Of XElement) = New List(Of XElement)

        ' Holds the codes already emitted, so that when several entries share a discipline code
        ' only the first one produces output.
        Dim ListaDisciplinasJaProcessadas As List(Of Integer) = New List(Of Integer)
        For Each DisciplinaProfessorTurmaMISI In ListaDisciplinas

            If ListaDisciplinasJaProcessadas.Contains(DisciplinaProfessorTurmaMISI.CodigoDisciplina_MISI) = False Then
                ListaDisciplinasJaProcessadas.Add(DisciplinaProfessorTurmaMISI.CodigoDisciplina_MISI)

                Dim Classificacao As String = ""

                'prcurar o registo da disciplina com a data mais recente menor ou igual á DataMaxima e obter a nota
                '-- Obter Avaliacao dos Alunos
                Dim Avaliacao As List(Of String) = EFAService_.DaAvaliacaoAlunosDisciplinaMIS(DisciplinaProfessorTurmaMISI.CodigoDisciplina_MISI, IDMatricula, IDTurma)
                ' The service result must have exactly two items: index 0 a date string and index
                ' 1 the grade. With any other count, or a blank grade, the Classificacao element
                ' is written empty.
                If Avaliacao.Count = 2 Then
                    If Trim(Avaliacao(1)) <> "" Then
                        Classificacao = Avaliacao(1)

                        'Verficar se á registo na pauta com data até á data maxima definida pelo utilizar.
                        '   se não existir zerar a nota
                        If IsDate(Avaliacao(0)) Then
                            ' If CDateMinha throws, the error is swallowed and the grade is kept,
                            ' just as when the date text fails IsDate.
                            Try
                                ' Compare returns a value above 0 only when the assessment date is
                                ' later than DataMaxima, and then the grade is cleared. A date
                                ' equal to DataMaxima keeps the grade.
                                If DateTime.Compare(GLOBAL_.UtilService.CDateMinha(Avaliacao(0)), DataMaxima) > 0 Then
                                    Classificacao = ""
                                End If
                            Catch ex As Exception

                            End Try
                        End If

                    End If
                End If

                ' Strips embedded line breaks so the grade is written as single-line element text.
                Classificacao = Classificacao.Replace(Environment.NewLine, "")

                '<Classificacoes>
                Dim XElementClassificaoFaltasEFA As XElement = New XElement("Classificacoes")
                '   <Disciplina>
                Dim XElementClassificaoFaltasEFAItemDisciplina As XElement = New XElement("Disciplina")
                XElementClassificaoFaltasEFAItemDisciplina.Add(DisciplinaProfessorTurmaMISI.CodigoDisciplina_MISI)
                XElementClassificaoFaltasEFA.Add(XElementClassificaoFaltasEFAItemDisciplina)

                '   <Classificacao>
                Dim XElementClassificaoFaltasEFAItemClassificacao As XElement = New XElement("Classificacao")
                ' A grade of exactly "0" is written as empty text; any other grade is cut to its
                ' first 32 characters by the 1-based Mid. For example, "0" becomes "" while "14"
                ' stays "14".
                XElementClassificaoFaltasEFAItemClassificacao.Add(Mid(If(Classificacao = "0", "", Classificacao), 1, 32))
                XElementClassificaoFaltasEFA.Add(XElementClassificaoFaltasEFAItemClassificacao)

                ' <FaltasJustificadas>
                Dim XElementClassificaoFaltasEFAFaltasjust As XElement = New XElement("FaltasJustificadas")
                ' No absence data is read in this method, so both absence counts are always the
                ' literal "0", in this block and in the EX copy.
                XElementClassificaoFaltasEFAFaltasjust.Add("0")
                XElementClassificaoFaltasEFA.Add(XElementClassificaoFaltasEFAFaltasjust)

                ' <FaltasInjustificadas>
                Dim XElementClassificaoFaltasEFAFaltasInjustificadas As XElement = New XElement("FaltasInjustificadas")
                XElementClassificaoFaltasEFAFaltasInjustificadas.Add("0")
                XElementClassificaoFaltasEFA.Add(XElementClassificaoFaltasEFAFaltasInjustificadas)

                ' The same list of elements ends up in the TipoAval block and, for P3, in the FN
                ' block as well.
                ListaDisciplinasClassifcacoesFaltas.Add(XElementClassificaoFaltasEFA)


                '<Classificacoes>
                Dim XElementClassificaoFaltasEFA_EX As XElement = New XElement("Classificacoes")
                '   <Disciplina>
                Dim XElementClassificaoFaltasEFAItemDisciplina_EX As XElement = New XElement("Disciplina")
                XElementClassificaoFaltasEFAItemDisciplina_EX.Add(DisciplinaProfessorTurmaMISI.CodigoDisciplina_MISI)
                XElementClassificaoFaltasEFA_EX.Add(XElementClassificaoFaltasEFAItemDisciplina_EX)

                '   <Classificacao>
                Dim XElementClassificaoFaltasEFAItemClassificacao_EX As XElement = New XElement("Classificacao")
                ' The EX copy always carries an empty grade, whatever the service returned.
                XElementClassificaoFaltasEFAItemClassificacao_EX.Add("")
                XElementClassificaoFaltasEFA_EX.Add(XElementClassificaoFaltasEFAItemClassificacao_EX)

                ' <FaltasJustificadas>
                Dim XElementClassificaoFaltasEFAFaltasjust_EX As XElement = New XElement("FaltasJustificadas")
                XElementClassificaoFaltasEFAFaltasjust_EX.Add("0")
                XElementClassificaoFaltasEFA_EX.Add(XElementClassificaoFaltasEFAFaltasjust_EX)

                ' <FaltasInjustificadas>
                Dim XElementClassificaoFaltasEFAFaltasInjustificadas_EX As XElement = New XElement("FaltasInjustificadas")
                XElementClassificaoFaltasEFAFaltasInjustificadas_EX.Add("0")
                XElementClassificaoFaltasEFA_EX.Add(XElementClassificaoFaltasEFAFaltasInjustificadas_EX)

                ListaDisciplinasClassifcacoesEX.Add(XElementClassificaoFaltasEFA_EX)
            End If
        Next

        '<Avaliacao>      ' Classificacoes.
        Dim ListaAvaliacoes As List(Of XElement) = New List(Of XElement)

        Dim XElementAvaliacao_P3 As XElement = Nothing
        Dim XElementAvaliacao_FN As XElement = Nothing
        Dim XElementAvaliacao_EX As XElement = Nothing
        ' Avaliacao blocks are created only when at least one discipline was passed and TipoAval
        ' is not blank after trimming.
        If ListaDisciplinas.Count > 0 AndAlso TipoAval.Trim <> "" Then
            ' <AvaliacaoDesc>
            Dim XElementAvaliacaoP1 As XElement = New XElement("AvaliacaoDesc")
            '   <TipoAval>
            Dim XElementAvaliacaoP1_TipoAval As XElement = New XElement("TipoAval")
            XElementAvaliacaoP1_TipoAval.Add(TipoAval)
            XElementAvaliacaoP1.Add(XElementAvaliacaoP1_TipoAval)
            ' Adding a List(Of XElement) adds each element as a child. Because these elements now
            ' have a parent, adding them again under FN makes copies instead of moving them.
            XElementAvaliacaoP1.Add(ListaDisciplinasClassifcacoesFaltas)
            XElementAvaliacao_P3 = XElementAvaliacaoP1
            ListaAvaliacoes.Add(XElementAvaliacao_P3)

            ' This comparison is exact and untrimmed, unlike the blank check above. For "P3" the
            ' blocks come out in the order P3, EX, FN.
            If TipoAval = "P3" Then
                ' <AvaliacaoDesc>
                Dim XElementAvaliacao_EX1 As XElement = New XElement("AvaliacaoDesc")
                '   <TipoAval>
                Dim XElementAvaliacao_TipoAval_EX As XElement = New XElement("TipoAval")
                XElementAvaliacao_TipoAval_EX.Add("EX")
                XElementAvaliacao_EX1.Add(XElementAvaliacao_TipoAval_EX)
                XElementAvaliacao_EX1.Add(ListaDisciplinasClassifcacoesEX)
                XElementAvaliacao_EX = XElementAvaliacao_EX1
                ListaAvaliacoes.Add(XElementAvaliacao_EX)

                ' <AvaliacaoDesc>
                Dim XElementAvaliacaoFN As XElement = New XElement("AvaliacaoDesc")
                '   <TipoAval>
                Dim XElementAvaliacaoFN_TipoAval As XElement = New XElement("TipoAval")
                XElementAvaliacaoFN_TipoAval.Add("FN")
                XElementAvaliacaoFN.Add(XElementAvaliacaoFN_TipoAval)
                XElementAvaliacaoFN.Add(ListaDisciplinasClassifcacoesFaltas)
                XElementAvaliacao_FN = XElementAvaliacaoFN
                ListaAvaliacoes.Add(XElementAvaliacao_FN)

            End If

        End If

        '<Turma Principal="true">
        Dim XElementTurma As XElement = New XElement("Turma")
        ' In this EFA path Principal is always "true", whatever other classes the student has.
        XElementTurma.Add(New XAttribute("Principal", "true"))

        '   <Turma_ID>
        Dim XElement_Turma_ID As XElement = New XElement("Turma_ID")
        XElement_Turma_ID.Add(Mid(CodigoTurmaMisi, 1, 32))
        XElementTurma.Add(XElement_Turma_ID)

        '   <Avaliacao>
        Dim XElement_Avaliacao As XElement = New XElement("Avaliacao")
        XElement_Avaliacao.Add(ListaAvaliacoes)
        XElementTurma.Add(XElement_Avaliacao)

        '</Turma>
        retorno.Add(XElementTurma)

        Return retorno


    End Function

    ''' <summary>
    ''' Builds the artistic-course enrolment block for one matricula, using the course of its class
    ''' and the cycle derived from its level.
    ''' </summary>
    Public Function RegularEBEnsinoArticuladoIntegrado(ByVal pkMatricula As Integer) As XElement

        Dim CursoArtisticoService As New InovarServices.GLOBAL_.MISI.CursoArtistico
        Dim TurmaService As New InovarServices.EnsinoBasico.TurmaServiceNovoLayout

        Dim matricula As New InovarDal.DALENSINOBASICO.Matricula(pkMatricula)

        Dim curso As InovarServices.GLOBAL_.MISI.CursoArtistico.CursoArtisticoDetalhes
        curso = CursoArtisticoService.GetCursoDaTurma(matricula.Fk_Turma)

        ' The result is indexed by NivelEnsino and yields a boolean. The first cycle that matches
        ' sets codigoCiclo, and if none matches it stays 0.
        Dim verificaNivel = TurmaService.VerificaNivelPeloAno(matricula.Fk_Nivel)

        Dim codigoCiclo As Integer = 0
        If verificaNivel(InovarServices.EnsinoBasico.NivelEnsino.PrimeiroCiclo) Then
            codigoCiclo = 1
        ElseIf verificaNivel(InovarServices.EnsinoBasico.NivelEnsino.SegundoCiclo) Then
            codigoCiclo = 2
        ElseIf verificaNivel(InovarServices.EnsinoBasico.NivelEnsino.TerceiroCiclo) Then
            codigoCiclo = 3
        End If

        Dim ArtisticoList As New List(Of XElement)

        ' Course code 7 leaves out CicloEB, AnoEB and Regime, so only the Curso element is
        ' written.
        If curso.CodCurso <> 7 Then
            ArtisticoList.Add(New XElement("CicloEB", codigoCiclo))
            ' AnoEB is the level key minus 4. For example, Fk_Nivel 9 gives AnoEB 5.
            ArtisticoList.Add(New XElement("AnoEB", matricula.Fk_Nivel - 4))
            ArtisticoList.Add(New XElement("Regime", "1"))
        End If

        ArtisticoList.Add(New XElement("Curso", curso.CodCurso))

        Return New XElement("EnsinoMatricula",
                                New XElement("Basico",
                                                New XElement("ArtisticoEB",
                                                                ArtisticoList
                                                            )
                                            )
                           )

    End Function

    ''' <summary>
    ''' Returns the Turma elements for one matricula. The branch depends on TipoAval and on the
    ''' ProgramaProfissional and ProgramaRecorrente flags, and only the recurrent branch with
    ''' SharedVars.nifIxrenix set can return more than one class with grades.
    ''' </summary>
    Public Function InscricaoTurma(ByVal TipoAval As String,
                                   ByVal IDTurma As Integer,
                                   ByVal IDMatricula As Integer,
                                   ByVal IDAluno As Integer,
                                   ByVal CodigoTurmaMisi As String,
                                   ByVal IDAno As Integer,
                                   ByVal DataMaxima As Date,
                                   ByVal ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
                                   ByVal ListaClassificacoesSecundario As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
                                   ByVal ProgramaProfissional As Boolean,
                                   ByVal ProgramaRecorrente As Boolean,
                                   ByVal ListaFaltasSecundario As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                                   ByVal ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                                   ByVal ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                                   ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)),
                                   ByVal acores As Boolean) As List(Of XElement)

        Dim retorno As New List(Of XElement)

        Dim ServiceGLOBAL As New ExportacaoMISIService

        Dim MisiSecundario As New EnsinoSecundario.MISIService

        Dim principal As String
        ' principal is "true" only when the service's principal class for this matricula, as of
        ' DataMaxima, is IDTurma. It is used only in the Case Else below and in the final branch.
        Dim primeiraTurma As Integer = New EnsinoBasico.MatriculaService().ListarPKTurmaPrincipalAlunoNEE(IDMatricula, DataMaxima)
        If primeiraTurma = IDTurma Then
            principal = "true"
        Else
            principal = "false"
        End If

        ' The branches are checked in order: blank TipoAval with neither programme flag, then
        ' professional, then recurrent, then the rest. So a blank TipoAval with either flag set
        ' still goes to that programme's branch, and professional wins if both flags are set.
        If TipoAval = "" AndAlso ProgramaProfissional = False And ProgramaRecorrente = False Then
            Dim XElementInscricaoTurma_TurmaTurmaId As XElement = Nothing

            Select Case IDAno
                ' For IDAno 14 to 16 it writes one Turma per class of the matricula, each with its
                ' own Principal flag and code. CodigoTurmaMisi and principal are ignored here.
                Case 14, 15, 16
                    For Each dtoTurma In MisiSecundario.DaListaTurmasDaMatricula(IDMatricula)
                        '<Turma Principal="true">
                        '        <Turma_ID>...</Turma_ID>
                        '        <Avaliacao></Avaliacao>
                        '    </Turma>
                        Dim turma_principalString As String = "true"

                        Dim tur As Turma = Nothing

                        ' ListaTurmaAgrupadasMISI maps a class key to a list whose first string is
                        ' parsed as the class id to use instead. In this branch the map may be
                        ' Nothing.
                        If ListaTurmaAgrupadasMISI IsNot Nothing Then
                            If ListaTurmaAgrupadasMISI.ContainsKey(dtoTurma.FK_Turma) Then
                                tur = New Turma(CInt(ListaTurmaAgrupadasMISI(dtoTurma.FK_Turma)(0)))
                            Else
                                tur = New Turma(dtoTurma.FK_Turma)
                            End If
                        Else
                            tur = New Turma(dtoTurma.FK_Turma)
                        End If

                        ' The code is built from the class's own school year and key, or from the
                        ' grouped class's year and key when the map has an entry.
                        Dim codigoMisi As String = ServiceGLOBAL.ConstroiCodigoTurmaParaMISI(tur.AnoLectivo, tur.Pk_Turma, False, False, False)

                        If dtoTurma.Turma_Principal = False Then
                            turma_principalString = "false"
                        End If

                        XElementInscricaoTurma_TurmaTurmaId = New XElement("Turma",
                            New XAttribute("Principal", turma_principalString),
                            New XElement("Turma_ID", Mid(codigoMisi, 1, 32)),
                            New XElement("Avaliacao", ""))

                        retorno.Add(XElementInscricaoTurma_TurmaTurmaId)
                    Next

                ' Every other IDAno writes a single Turma with the code and principal flag worked
                ' out by the caller and above.
                Case Else
                    '<Turma Principal="true">
                    '        <Turma_ID>...</Turma_ID>
                    '        <Avaliacao></Avaliacao>
                    '    </Turma>
                    XElementInscricaoTurma_TurmaTurmaId = New XElement("Turma",
                        New XAttribute("Principal", principal),
                        New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)),
                        New XElement("Avaliacao", ""))

                    retorno.Add(XElementInscricaoTurma_TurmaTurmaId)

            End Select


        ElseIf ProgramaProfissional Then

            ' Unlike the branch above, this one has no Nothing check, so ListaTurmaAgrupadasMISI
            ' must be supplied whenever ProgramaProfissional is set.
            If ListaTurmaAgrupadasMISI.ContainsKey(IDTurma) Then
                Dim tur As InovarProfissionalDAL.DAL.Turma = New InovarProfissionalDAL.DAL.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurma)(0)))
                CodigoTurmaMisi = ServiceGLOBAL.ConstroiCodigoTurmaParaMISI(tur.AnoLectivo, tur.Pk_Turma, True, False, False)
            End If

            ' Grades for TipoAval come from Classificacoes. The FN and EX lists stay Nothing
            ' unless TipoAval is "P3", and XElement skips Nothing content, so only the TipoAval
            ' block appears in that case.
            Dim Listclass As List(Of XElement) = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, ListaFaltasProfissional)

            Dim ListclassFN As List(Of XElement) = Nothing
            Dim ListclassEX As List(Of XElement) = Nothing

            If TipoAval = "P3" Then
                ListclassFN = Classificacoes_FN(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasProfissional, acores)
                ListclassEX = Classificacoes_EX(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasProfissional, acores)
            End If

            ' The professional branch always marks its single Turma as principal. Inside
            ' Avaliacao, EX is placed before FN.
            Dim XElementInscricaoTurma_TurmaTurmaId = New XElement("Turma",
                 New XAttribute("Principal", "true"),
                 New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)),
                 New XElement("Avaliacao",
                            Listclass,
                            ListclassEX,
                            ListclassFN
                             )
            )

            retorno.Add(XElementInscricaoTurma_TurmaTurmaId)

        ElseIf ProgramaRecorrente Then
            'Não existe necessidade de methodo específico

            If SharedVars.nifIxrenix Then

                ' Selects each distinct matricula/class pair of IDAluno in SharedVars.AnoExportar,
                ' using only matriculas with ExportarAlunoMISI not equal to 0. The joins go from
                ' Turma through OfertaCurricular, OfertaTurno and LinhaMatricula to Matricula.
                Dim ListaDatatableMatricula As DataTable = InovarRecorrenteDAL.DAL.DB.Select("DISTINCT " & InovarRecorrenteDAL.DAL.Matricula.Columns.Pk_Matricula,
                                                                                      InovarRecorrenteDAL.DAL.Turma.Columns.Fk_Ano,
                                                                                      InovarRecorrenteDAL.DAL.Turma.Columns.Pk_Turma).From(InovarRecorrenteDAL.DAL.Turma.Schema).InnerJoin(InovarRecorrenteDAL.DAL.OfertaCurricular.Fk_TurmaColumn, InovarRecorrenteDAL.DAL.Turma.Pk_TurmaColumn).InnerJoin(InovarRecorrenteDAL.DAL.OfertaTurno.Fk_OfertaCurricularColumn, InovarRecorrenteDAL.DAL.OfertaCurricular.Pk_OfertaCurricularColumn).InnerJoin(InovarRecorrenteDAL.DAL.LinhaMatricula.Fk_OfertaTurnoColumn, InovarRecorrenteDAL.DAL.OfertaTurno.Pk_OfertaTurnoColumn).InnerJoin(InovarRecorrenteDAL.DAL.Matricula.Pk_MatriculaColumn, InovarRecorrenteDAL.DAL.LinhaMatricula.Fk_MatriculaColumn).Where(InovarRecorrenteDAL.DAL.Matricula.Columns.Fk_Aluno).IsEqualTo(IDAluno).And(InovarRecorrenteDAL.DAL.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).And(InovarRecorrenteDAL.DAL.Matricula.Columns.ExportarAlunoMISI).IsNotEqualTo(0).ExecuteDataSet.Tables(0)

                ' The highest Fk_Ano is found from these rows, so at least one row is needed here.
                Dim listDistinctYear As List(Of Integer) = ListaDatatableMatricula.Distinct(Of Integer)(InovarRecorrenteDAL.DAL.Turma.Columns.Fk_Ano)

                Dim maxYear As Integer = listDistinctYear.Select(Function(x) x).Max()

                ' The principal class is the one in the first row whose Fk_Ano equals the maximum.
                ' For example, rows in years 10 and 11 make the year-11 class principal.
                Dim PKTurmaMax As Integer = ListaDatatableMatricula.Select(InovarRecorrenteDAL.DAL.Turma.Columns.Fk_Ano & " = " & maxYear).First.Try(InovarRecorrenteDAL.DAL.Turma.Columns.Pk_Turma, 0)

                For Each Drow As DataRow In ListaDatatableMatricula.Rows

                    Dim PKMatricula As Integer = Drow.Try(InovarRecorrenteDAL.DAL.Matricula.Columns.Pk_Matricula, 0)

                    Dim PKTurma As Integer = Drow.Try(InovarRecorrenteDAL.DAL.Turma.Columns.Pk_Turma, 0)

                    ' Grades are computed for each row's own matricula, not for IDMatricula.
                    Dim ListclassRec As List(Of XElement) = Classificacoes(False, TipoAval, PKMatricula, ListaClassificacoes, ListaFaltasRecorrente)

                    Dim ListclassFNRec As List(Of XElement) = Nothing
                    Dim ListclassEXRec As List(Of XElement) = Nothing

                    ' A grouped class replaces the row's class, and its own school year is used.
                    ' Otherwise the code is built from AnoExportar and the row's class key.
                    If ListaTurmaAgrupadasMISI.ContainsKey(PKTurma) Then
                        Dim tur As InovarRecorrenteDAL.DAL.Turma = New InovarRecorrenteDAL.DAL.Turma(CInt(ListaTurmaAgrupadasMISI(PKTurma)(0)))
                        CodigoTurmaMisi = ServiceGLOBAL.ConstroiCodigoTurmaParaMISI(tur.AnoLectivo, tur.Pk_Turma, False, False, True)
                    Else
                        CodigoTurmaMisi = ServiceGLOBAL.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, PKTurma, False, False, True)
                    End If

                    If TipoAval = "P3" Then
                        ListclassFNRec = Classificacoes_FN(False, True, 0, PKMatricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                        ListclassEXRec = Classificacoes_EX(False, True, 0, PKMatricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                    End If

                    Dim strValue As String = "false"

                    ' Only rows whose class matches PKTurmaMax are marked principal, so several
                    ' rows can be "true" if they share that class.
                    If PKTurma = PKTurmaMax Then strValue = "true"

                    Dim XElementInscricaoTurmaRec = New XElement("Turma",
                         New XAttribute("Principal", strValue),
                         New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)),
                         New XElement("Avaliacao",
                                    ListclassRec,
                                    ListclassEXRec,
                                    ListclassFNRec
                                     )
                    )

                    retorno.Add(XElementInscricaoTurmaRec)


                Next

                ' Returns at once, so the single-Turma recurrent path below is skipped whenever
                ' this flag is set.
                Return retorno
            End If


            ' Without the flag, a single principal Turma is built for IDMatricula, with the code
            ' replaced when its class is grouped.
            Dim Listclass As List(Of XElement) = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente)

            Dim ListclassFN As List(Of XElement) = Nothing
            Dim ListclassEX As List(Of XElement) = Nothing

            If ListaTurmaAgrupadasMISI.ContainsKey(IDTurma) Then
                Dim tur As InovarRecorrenteDAL.DAL.Turma = New InovarRecorrenteDAL.DAL.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurma)(0)))
                CodigoTurmaMisi = ServiceGLOBAL.ConstroiCodigoTurmaParaMISI(tur.AnoLectivo, tur.Pk_Turma, False, False, True)
            End If

            If TipoAval = "P3" Then
                ListclassFN = Classificacoes_FN(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                ListclassEX = Classificacoes_EX(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
            End If

            Dim XElementInscricaoTurma_TurmaTurmaId = New XElement("Turma",
                 New XAttribute("Principal", "true"),
                 New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)),
                 New XElement("Avaliacao",
                            Listclass,
                            ListclassEX,
                            ListclassFN
                             )
            )

            retorno.Add(XElementInscricaoTurma_TurmaTurmaId)

        Else   ' Secundario, Ensino  Basico
            ' Secondary and basic education pass empty absence dictionaries. FN and EX get IDAno
            ' and a second flag of False, whereas both programme branches pass True and 0.
            Dim Listclass As List(Of XElement) = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)))

            Dim ListclassFN As List(Of XElement) = Nothing
            Dim ListclassEX As List(Of XElement) = Nothing

            If TipoAval = "P3" Then
                ListclassFN = Classificacoes_FN(False, False, IDAno, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores)
                ListclassEX = Classificacoes_EX(False, False, IDAno, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores)
            End If

            Dim XElementInscricaoTurma_TurmaTurmaId = New XElement("Turma",
                     New XAttribute("Principal", principal),
                     New XElement("Turma_ID", Mid(CodigoTurmaMisi, 1, 32)),
                     New XElement("Avaliacao",
                                Listclass,
                                ListclassEX,
                                ListclassFN
                                 )
                )

            ' This Turma uses the caller's code and the principal flag computed from DataMaxima.
            retorno.Add(XElementInscricaoTurma_TurmaTurmaId)
        End If

        ' The list always holds at least one element, except when the recurrent query returns no
        ' rows.
        Return retorno


    End Function


End Class
