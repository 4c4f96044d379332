' Builds the Turma XML elements that list the classes a student enrollment belongs to, with each
' class's grade blocks under Avaliacao when the path produces them. InscricaoTurma chooses one of
' four paths from TipoAval and the two programme flags: a grade-free listing for regular
' programmes when TipoAval is empty, a professional path, a recurrent path that may emit one
' element per recurrent enrollment, and a default path. The grade blocks come from Classificacoes,
' Classificacoes_FN and Classificacoes_EX. InscricaoTurmaEFA builds a single Turma from
' per-discipline grades returned by EFAService. Every Turma_ID is cut to its first 32 characters,
' so a 40-character code keeps only its first 32.
Imports InovarDal
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarServices.EducacaoFormacaoAdultos
Imports InovarServices.EnsinoSecundario
Imports InovarServices.ExportSeguros
Imports InovarServices.DALDTOs
Imports InovarDal.DALEXTERNAL

Imports SPD = InovarDal.DALSPD
Imports ENS = InovarDal.DALENSINOBASICO
Imports FR = InovarDal.DALFormacaoRecorrente
Imports PROF = InovarProfissionalDAL.DAL
Imports SIE = InovarDal.DALensinoSecundarioIEFP
Imports EFA = InovarDal.DALEDUCACAOFORMACAOADULTOS
Imports REC = InovarRecorrenteDAL.DAL


Partial Public Class OldExport2324
    ''' <summary>
    ''' Returns the Turma elements for one enrollment. In InscricaoTurma, a class found as a key in
    ''' ListaTurmaAgrupadasMISI is reported under the code of the first id in its list. The
    ''' professional and recurrent paths call ContainsKey on that dictionary, so they need it to be
    ''' non-null.
    ''' </summary>
    Public Function InscricaoTurma(TipoAval As String, IDTurma As Integer, IDMatricula As Integer, IDAluno As Integer, CodigoTurmaMisi As String,
                                   IDAno As Integer, DataMaxima As Date, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
                                   ListaClassificacoesSecundario As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ProgramaProfissional As Boolean,
                                   ProgramaRecorrente As Boolean, ListaFaltasSecundario As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                                   ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                                   ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                                   ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), acores As Boolean) As List(Of XElement)
        Dim InscricaoTurmaMisi As New List(Of XElement)
        Dim MISIService As New GLOBAL_.ExportacaoMISIService
        Dim Service As New EnsinoSecundario.MISIService
        Dim AlunoPrincipalTurma As String
        Select Case TipoAval
            Case "P1"
            Case "P2"
            Case "P3"
        End Select
        ' The student is marked principal in this class only when the principal class found for
        ' the enrollment at DataMaxima is IDTurma itself. The professional and both recurrent
        ' paths do not use this value.
        AlunoPrincipalTurma = If((New InovarServices.EnsinoBasico.MatriculaService).ListarPKTurmaPrincipalAlunoNEE(IDMatricula, DataMaxima) = IDTurma, "true", "false")

        ' An empty TipoAval means no grades. For regular programmes this block returns early, so
        ' the default branch further down only runs with a non-empty TipoAval. Professional and
        ' recurrent enrollments with an empty TipoAval fall through and still go through
        ' Classificacoes.
        If TipoAval = "" Then
            Dim NewTurma As XElement = Nothing
            If ProgramaProfissional = False And ProgramaRecorrente = False Then
                Select Case IDAno
                    ' For IDAno 14, 15 and 16, every class of the enrollment is listed, not only
                    ' IDTurma. Each listed class gets its own Principal flag.
                    Case 14, 15, 16
                        For Each Turma In Service.DaListaTurmasDaMatricula(IDMatricula)
                            Dim AlunoPrincipalTurma2 As String = "true"
                            Dim TurmaM As ENS.Turma = Nothing
                            ' When the class is grouped, the code is built from the first class id
                            ' stored for it. Otherwise it is built from the class itself.
                            If ListaTurmaAgrupadasMISI IsNot Nothing Then
                                If ListaTurmaAgrupadasMISI.ContainsKey(Turma.FK_Turma) Then
                                    TurmaM = New ENS.Turma(CInt(ListaTurmaAgrupadasMISI(Turma.FK_Turma)(0)))
                                Else
                                    TurmaM = New ENS.Turma(Turma.FK_Turma)
                                End If
                            Else
                                TurmaM = New ENS.Turma(Turma.FK_Turma)
                            End If

                            ' The three False flags are the regular-programme variant of the code.
                            ' The professional path passes True first, and the recurrent paths
                            ' pass True last.
                            Dim CodgioTurma As String = MISIService.ConstroiCodigoTurmaParaMISI(TurmaM.AnoLectivo, TurmaM.Pk_Turma, False, False, False)

                            ' This flag comes from the class link, not from the DataMaxima lookup
                            ' above. It starts as "true" and becomes "false" only when
                            ' Turma_Principal is False.
                            If Turma.Turma_Principal = False Then
                                AlunoPrincipalTurma2 = "false"
                            End If
                            NewTurma = <Turma Principal=<%= AlunoPrincipalTurma2 %>>
                                           <Turma_ID><%= Mid(CodgioTurma, 1, 32) %></Turma_ID>
                                           <Avaliacao><%= "" %></Avaliacao>
                                       </Turma>
                            InscricaoTurmaMisi.Add(NewTurma)
                        Next
                    ' For any other year, one element is produced with the caller's code and the
                    ' DataMaxima-based principal flag.
                    Case Else
                        NewTurma = <Turma Principal=<%= AlunoPrincipalTurma %>>
                                       <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                       <Avaliacao><%= "" %></Avaliacao>
                                   </Turma>
                        InscricaoTurmaMisi.Add(NewTurma)
                End Select
                Return InscricaoTurmaMisi
            End If

        End If
        ' Professional classes are always reported as principal. Grouping replaces the caller's
        ' CodigoTurmaMisi before the element is built.
        If ProgramaProfissional Then
            If ListaTurmaAgrupadasMISI.ContainsKey(IDTurma) Then
                Dim TurmaPrinc As New PROF.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurma)(0)))
                CodigoTurmaMisi = MISIService.ConstroiCodigoTurmaParaMISI(TurmaPrinc.AnoLectivo, TurmaPrinc.Pk_Turma, True, False, False)
            End If

            ' Term grades and absences come from the professional dictionaries.
            Dim ListadeClassificacoes As List(Of XElement) = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, ListaFaltasProfissional)
            Dim ListaDeClassificacoes100FN As List(Of XElement) = Nothing
            Dim ListaDeClassificacoes100Ex As List(Of XElement) = Nothing
            ' Only P3 adds the EX and FN blocks, built with the professional flag set and year 0.
            ' For other types these stay Nothing, and LINQ to XML skips null content, so Avaliacao
            ' then holds only the term grades.
            If TipoAval = "P3" Then
                ListaDeClassificacoes100FN = Classificacoes_FN(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasProfissional, acores)
                ListaDeClassificacoes100Ex = Classificacoes_EX(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasProfissional, acores)
            End If

            ' Inside Avaliacao the blocks appear in this order: term grades, then EX, then FN.
            Dim NewTurma1 As XElement = <Turma Principal="true">
                                            <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                            <Avaliacao>
                                                <%= ListadeClassificacoes %>
                                                <%= ListaDeClassificacoes100Ex %>
                                                <%= ListaDeClassificacoes100FN %>
                                            </Avaliacao>
                                        </Turma>

            InscricaoTurmaMisi.Add(NewTurma1)

        ElseIf ProgramaRecorrente Then
            ' Under this shared flag, classes are read from the database rather than taken from
            ' IDTurma and IDMatricula. The caller's CodigoTurmaMisi is overwritten on each row.
            If SharedVars.nifIxrenix Then

                ' Returns distinct (enrollment, year, class) rows for the student in
                ' SharedVars.AnoExportar, keeping only enrollments whose ExportarAlunoMISI is
                ' non-zero.
                Dim DSDataSource As DataSet = REC.DB.Select("DISTINCT " & REC.Matricula.Columns.Pk_Matricula,
                                                        REC.Turma.Columns.Fk_Ano,
                                                        REC.Turma.Columns.Pk_Turma).From(REC.Turma.Schema).
                                                InnerJoin(REC.OfertaCurricular.Fk_TurmaColumn,
                                                          REC.Turma.Pk_TurmaColumn).
                                                InnerJoin(REC.OfertaTurno.Fk_OfertaCurricularColumn,
                                                          REC.OfertaCurricular.Pk_OfertaCurricularColumn).
                                                InnerJoin(REC.LinhaMatricula.Fk_OfertaTurnoColumn,
                                                          REC.OfertaTurno.Pk_OfertaTurnoColumn).
                                                InnerJoin(REC.Matricula.Pk_MatriculaColumn,
                                                          REC.LinhaMatricula.Fk_MatriculaColumn).
                                                Where(REC.Matricula.Columns.Fk_Aluno).IsEqualTo(IDAluno).
                                                And(REC.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).
                                                And(REC.Matricula.Columns.ExportarAlunoMISI).IsNotEqualTo(0).ExecuteDataSet

                ' At least one row is required here, because Max on an empty list raises an
                ' exception.
                Dim AnosP1 As List(Of Integer) = DSDataSource.Tables(0).Distinct(Of Integer)(REC.Turma.Columns.Fk_Ano)
                Dim MaxAno As Integer = AnosP1.Select(Function(x) x).Max
                ' The principal class is the class on the first row with the highest year. For
                ' example, rows (year 10, class 5) and (year 11, class 8) give MaxAno 11 and
                ' UltimaTurma 8.
                Dim UltimaTurma As Integer = DSDataSource.Tables(0).Select(REC.Turma.Columns.Fk_Ano & " = " & MaxAno).First.Try(REC.Turma.Columns.Pk_Turma, 0)

                ' One Turma element is emitted per row. Continuing the example, class 8 gets
                ' Principal "true" and class 5 gets "false".
                For Each Linha As DataRow In DSDataSource.Tables(0).Rows
                    Dim MatriculaRecorrente As Integer = Linha.Try(REC.Matricula.Columns.Pk_Matricula, 0)
                    Dim TurmaRecorrente As Integer = Linha.Try(REC.Turma.Columns.Pk_Turma, 0)
                    ' Grades are read with the row's own enrollment id, not IDMatricula.
                    Dim ListadeClassificacoesFR As List(Of XElement) = Classificacoes(False, TipoAval,
                                                                        MatriculaRecorrente, ListaClassificacoes,
                                                                        ListaFaltasRecorrente)
                    Dim ListaDeClassificacoes100FN As List(Of XElement) = Nothing
                    Dim ListaDeClassificacoes100Ex As List(Of XElement) = Nothing

                    ' A grouped class takes its code from the first id in its group and from that
                    ' class's own year. An ungrouped class uses AnoExportar.
                    If ListaTurmaAgrupadasMISI.ContainsKey(TurmaRecorrente) Then
                        Dim turmaP1 As New REC.Turma(CInt(ListaTurmaAgrupadasMISI(TurmaRecorrente)(0)))
                        CodigoTurmaMisi = MISIService.ConstroiCodigoTurmaParaMISI(turmaP1.AnoLectivo, turmaP1.Pk_Turma, False, False, True)
                    Else

                        CodigoTurmaMisi = MISIService.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, TurmaRecorrente, False, False, True)
                    End If

                    If TipoAval = "P3" Then
                        ListaDeClassificacoes100FN = Classificacoes_FN(False, True, 0, MatriculaRecorrente, ListaClassificacoes, ListaFaltasRecorrente, acores)
                        ListaDeClassificacoes100Ex = Classificacoes_EX(False, True, 0, MatriculaRecorrente, ListaClassificacoes, ListaFaltasRecorrente, acores)
                    End If
                    ' Only the row whose class equals UltimaTurma is marked principal. If that
                    ' class appears on several rows, each of those rows is marked principal.
                    Dim Principal As String = If(TurmaRecorrente = UltimaTurma, "true", "false")
                    Dim NewTurma3 As XElement = <Turma Principal=<%= Principal %>>
                                                    <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                                    <Avaliacao>
                                                        <%= ListadeClassificacoesFR %>
                                                        <%= ListaDeClassificacoes100Ex %>
                                                        <%= ListaDeClassificacoes100FN %>
                                                    </Avaliacao>
                                                </Turma>
                    InscricaoTurmaMisi.Add(NewTurma3)
                Next

            Else
                ' Without the shared flag, recurrent enrollments follow the professional path: one
                ' element, always principal, with the recurrent code variant and recurrent
                ' absences.
                Dim ListadeClassificacoes As List(Of XElement) = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente)
                Dim ListaDeClassificacoes100FN As List(Of XElement) = Nothing
                Dim ListaDeClassificacoes100Ex As List(Of XElement) = Nothing
                If ListaTurmaAgrupadasMISI.ContainsKey(IDTurma) Then
                    Dim TurmaPrinc As New REC.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurma)(0)))
                    CodigoTurmaMisi = MISIService.ConstroiCodigoTurmaParaMISI(TurmaPrinc.AnoLectivo,
                                                                                          TurmaPrinc.Pk_Turma, False,
                                                                                          False,
                                                                                          True)
                End If
                If TipoAval = "P3" Then
                    ListaDeClassificacoes100FN = Classificacoes_FN(False, True, 0, IDMatricula,
                                                                       ListaClassificacoes, ListaFaltasRecorrente, acores)
                    ListaDeClassificacoes100Ex = Classificacoes_EX(False, True, 0, IDMatricula,
                                                                       ListaClassificacoes, ListaFaltasRecorrente, acores)
                End If

                Dim NewTurma1 As XElement = <Turma Principal="true">
                                                <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                                <Avaliacao>
                                                    <%= ListadeClassificacoes %>
                                                    <%= ListaDeClassificacoes100Ex %>
                                                    <%= ListaDeClassificacoes100FN %>
                                                </Avaliacao>
                                            </Turma>

                InscricaoTurmaMisi.Add(NewTurma1)
            End If

        Else
            ' Regular programmes pass an empty absence dictionary, so no absence data from the
            ' caller's lists reaches these blocks.
            Dim ListadeClassificacoes As List(Of XElement) = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)))
            Dim ListaDeClassificacoes100FN As List(Of XElement) = Nothing
            Dim ListaDeClassificacoes100Ex As List(Of XElement) = Nothing
            ' Unlike the professional and recurrent paths, FN and EX get the real IDAno with the
            ' professional flag False.
            If TipoAval = "P3" Then
                ListaDeClassificacoes100FN = Classificacoes_FN(False, False, IDAno, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores)
                ListaDeClassificacoes100Ex = Classificacoes_EX(False, False, IDAno, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores)
            End If
            ' The principal flag here is the DataMaxima-based value computed above.
            Dim NewTurma3 As XElement = <Turma Principal=<%= AlunoPrincipalTurma %>>
                                            <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                            <Avaliacao>
                                                <%= ListadeClassificacoes %>
                                                <%= ListaDeClassificacoes100Ex %>
                                                <%= ListaDeClassificacoes100FN %>
                                            </Avaliacao>
                                        </Turma>
            InscricaoTurmaMisi.Add(NewTurma3)
        End If
        Return InscricaoTurmaMisi
    End Function
    ''' <summary>
    ''' Produces exactly one Turma element, always marked principal. Avaliacao holds at most three
    ''' AvaliacaoDesc blocks: the term, EX and FN.
    ''' </summary>
    Public Function InscricaoTurmaEFA(IDTurma As Integer,
                                      IDMatricula As Integer, DataMaxima As Date, TipoAval As String, CodigoTurmaMisi As String, ListaDisciplinas As List(Of DTODisciplinaProfessorTurmaMISI)) As List(Of XElement)
        Dim ServicoEFA As New EFAService
        Dim InscricaoTurmaMisi As New List(Of XElement)
        Dim ClassificacoesDisciplinas As New List(Of XElement)
        Dim ClassificacoesDisciplinasEX As New List(Of XElement)
        Dim ListaDisciplinasUnicas As New List(Of Integer)
        ' Disciplines are deduplicated by CodigoDisciplina_MISI, and the first occurrence wins. A
        ' list with two entries sharing code 7 yields one grade for 7.
        For Each Disciplina In ListaDisciplinas
            If ListaDisciplinasUnicas.Contains(Disciplina.CodigoDisciplina_MISI) = False Then
                ListaDisciplinasUnicas.Add(Disciplina.CodigoDisciplina_MISI)

                Dim Classificao As String = ""
                ' The grade is used only when the service returns exactly two items: a date first,
                ' then the grade. Any other count, or a blank grade, leaves the grade empty.
                Dim ListaAvaliacao As List(Of String) = ServicoEFA.DaAvaliacaoAlunosDisciplinaMIS(CStr(Disciplina.CodigoDisciplina_MISI), IDMatricula, IDTurma)
                If ListaAvaliacao.Count = 2 Then
                    If Trim(ListaAvaliacao.Item(1)) <> "" Then
                        Classificao = ListaAvaliacao.Item(1)
                        ' A grade whose date falls after DataMaxima is dropped. If the date passes
                        ' IsDate but CDateMinha throws, the exception is swallowed and the grade
                        ' is kept.
                        If IsDate(ListaAvaliacao.Item(0)) Then
                            Try
                                If UtilService.CDateMinha(ListaAvaliacao.Item(0)) > DataMaxima Then
                                    Classificao = ""
                                End If
                            Catch exc As Exception
                            End Try
                        End If
                    End If
                End If

                Dim ClassificacaoEncodada As String
                ' Line breaks are removed, so "1" followed by a newline and then "4" becomes "14".
                ' A grade of exactly "0" is then written as empty, and any grade is cut to 32
                ' characters.
                ClassificacaoEncodada = Classificao.Replace(Environment.NewLine, "")

                ' Absence counts are always written as "0" for these disciplines.
                Dim NewClassificacao As XElement = <Classificacoes>
                                                       <Disciplina><%= Disciplina.CodigoDisciplina_MISI %></Disciplina>
                                                       <Classificacao><%= Mid(If(ClassificacaoEncodada = "0", "", ClassificacaoEncodada), 1, 32) %></Classificacao>
                                                       <FaltasJustificadas>
                                                           <%= "0" %>
                                                       </FaltasJustificadas>
                                                       <FaltasInjustificadas>
                                                           <%= "0" %>
                                                       </FaltasInjustificadas>
                                                   </Classificacoes>


                ClassificacoesDisciplinas.Add(NewClassificacao)
                ' A parallel EX entry is built for each discipline with an empty grade, so the EX
                ' block lists the same disciplines as the term block.
                Dim NewClassificacao2 As XElement = <Classificacoes>
                                                        <Disciplina><%= Disciplina.CodigoDisciplina_MISI %></Disciplina>
                                                        <Classificacao><%= "" %></Classificacao>
                                                        <FaltasJustificadas>
                                                            <%= "0" %>
                                                        </FaltasJustificadas>
                                                        <FaltasInjustificadas>
                                                            <%= "0" %>
                                                        </FaltasInjustificadas>
                                                    </Classificacoes>

                ClassificacoesDisciplinasEX.Add(NewClassificacao2)
            End If
        Next

        Dim Classificacoes2 As New List(Of XElement)
        Dim AvaliacaoPeriodo As XElement = Nothing
        Dim EX As XElement = Nothing
        Dim FN As XElement = Nothing

        ' The AvaliacaoDesc blocks are added only when there is at least one discipline and
        ' TipoAval is not blank. Otherwise Avaliacao is written empty.
        If ListaDisciplinas.Count > 0 Then
            If TipoAval.Trim <> "" Then
                ' The term block is labelled with the caller's TipoAval as given, untrimmed.
                AvaliacaoPeriodo = <AvaliacaoDesc>
                             <TipoAval><%= TipoAval %></TipoAval>
                             <%= ClassificacoesDisciplinas %>
                         </AvaliacaoDesc>
                Classificacoes2.Add(AvaliacaoPeriodo)
                If TipoAval = "P3" Then
                    EX = <AvaliacaoDesc>
                             <TipoAval><%= "EX" %></TipoAval>
                             <%= ClassificacoesDisciplinasEX %>
                         </AvaliacaoDesc>
                    Classificacoes2.Add(EX)

                    ' FN reuses the term grades already placed under AvaliacaoPeriodo. LINQ to XML copies
                    ' elements that already have a parent, so both blocks hold their own copies.
                    FN = <AvaliacaoDesc>
                             <TipoAval><%= "FN" %></TipoAval>
                             <%= ClassificacoesDisciplinas %>
                         </AvaliacaoDesc>
                    Classificacoes2.Add(FN)
                End If
            End If
        End If
        ' The Turma element is built whether or not any grade blocks exist.
        Dim NewTurma As XElement = <Turma Principal="true">
                                       <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                       <Avaliacao>
                                           <%= Classificacoes2 %>
                                       </Avaliacao>
                                   </Turma>
        InscricaoTurmaMisi.Add(NewTurma)
        Return InscricaoTurmaMisi
    End Function
End Class
