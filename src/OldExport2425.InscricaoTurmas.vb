' Builds the class-enrolment part of the MISI export for one student as lists of <Turma> XML
' elements, each holding a class code cut to 32 characters, a Principal flag and an <Avaliacao>
' block. InscricaoTurma picks a path from TipoAval and the professional and recurrent flags.
' Period grades come from Classificacoes, and for P3 the exam (EX) and final (FN) blocks come from
' Classificacoes_EX and Classificacoes_FN. InscricaoTurmaEFA builds the same shape for
' adult-education classes from per-discipline grades read through EFAService. A class that is a
' key in ListaTurmaAgrupadasMISI is exported under the code of the first class listed for it.
Imports System.Collections.Generic
Imports System.Linq

Imports System.Xml.Linq

Imports InovarDal.COMMONs

Imports InovarDal.DALENSINOBASICO

Imports InovarServices.DALDTOs
Imports InovarServices.GLOBAL_

Imports InovarMais.Core.Extensions.Data
Imports DAL = InovarRecorrenteDAL.DAL

Partial Public Class OldExport2425

#Region "Ano/Turma/Disciplina"

    ''' <summary>
    ''' Returns the &lt;Turma&gt; elements for one enrolment. When TipoAval is empty and neither
    ''' program flag is set, it returns entries with an empty &lt;Avaliacao&gt; and stops. Otherwise
    ''' the professional, recurrent or regular branch adds grade blocks. An empty TipoAval with a
    ''' program flag set still falls through to that program's branch.
    ''' </summary>
    Public Function InscricaoTurma(ByVal TipoAval As String, ByVal IDTurma As Integer, ByVal IDMatricula As Integer, ByVal IDAluno As Integer, _
                                   ByVal CodigoTurmaMisi As String, ByVal IDAno As Integer, ByVal DataMaxima As Date, _
                                   ByVal ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), _
                                   ByVal ListaClassificacoesSecundario As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), _
                                   ByVal ProgramaProfissional As Boolean, ByVal ProgramaRecorrente As Boolean, _
                                   ByVal ListaFaltasSecundario As Dictionary(Of Integer, List(Of DTOFaltasMISI)), _
                                   ByVal ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), _
                                   ByVal ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)), _
                                   ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), ByVal acores As Boolean) As List(Of XElement)

        Dim ListaTurma As New List(Of XElement)
        Dim EXP As New InovarServices.GLOBAL_.ExportacaoMISIService
        Dim MS As New InovarServices.EnsinoSecundario.MISIService

        Dim TurmaPrincipal As String = ""
        Select Case TipoAval
            Case "P1", "P2"
                TurmaPrincipal = "false"
            Case "P3"
                TurmaPrincipal = "true"
        End Select
        Dim eh_turma_principal As String = ""
        ' ValorPrincipal is "true" only when the service's principal class for this enrolment, up
        ' to DataMaxima, is IDTurma. It is used on the regular paths, while the professional path
        ' always writes "true".
        Dim ValorPrincipal As String = If((New InovarServices.EnsinoBasico.MatriculaService).ListarPKTurmaPrincipalAlunoNEE(IDMatricula, DataMaxima) = IDTurma, "true", "false")
        If TipoAval = "" Then
            Dim Turma As XElement = Nothing

            If Not ProgramaProfissional And Not ProgramaRecorrente Then

                ' Years 14, 15 and 16 emit one entry for each class of the enrolment returned by
                ' MISIService. Any other year emits a single entry for the code that was passed
                ' in.
                Select Case IDAno
                    Case 14, 15, 16
                        For Each _registo In MS.DaListaTurmasDaMatricula(IDMatricula)
                            eh_turma_principal = "true"
                            Dim TurmaLista As InovarDal.DALENSINOBASICO.Turma = Nothing
                            ' A class found as a key is exported under the first class listed for
                            ' it, parsed with CInt. The Nothing check lets callers leave out the
                            ' dictionary, but only on this path.
                            If Not ListaTurmaAgrupadasMISI Is Nothing Then
                                If ListaTurmaAgrupadasMISI.ContainsKey(_registo.FK_Turma) Then
                                    TurmaLista = New InovarDal.DALENSINOBASICO.Turma(CInt(ListaTurmaAgrupadasMISI(_registo.FK_Turma)(0)))
                                Else
                                    TurmaLista = New InovarDal.DALENSINOBASICO.Turma(_registo.FK_Turma)
                                End If
                            Else
                                TurmaLista = New InovarDal.DALENSINOBASICO.Turma(_registo.FK_Turma)
                            End If
                            Dim CodigoTurma As String
                            CodigoTurma = EXP.ConstroiCodigoTurmaParaMISI(TurmaLista.AnoLectivo, TurmaLista.Pk_Turma)
                            ' The flag is reset to "true" on each iteration and becomes "false"
                            ' only when the record is not marked as the principal class.
                            If Not _registo.Turma_Principal Then
                                eh_turma_principal = "false"
                            End If
                            ' Mid keeps at most the first 32 characters, so a 40-character code
                            ' loses its last 8. <Avaliacao> stays empty because no grades are sent
                            ' when TipoAval is empty.
                            Turma = <Turma Principal=<%= eh_turma_principal %>>
                                        <Turma_ID><%= Mid(CodigoTurma, 1, 32) %></Turma_ID>
                                        <Avaliacao></Avaliacao>
                                    </Turma>
                            ListaTurma.Add(Turma)
                        Next
                    Case Else
                        Turma = <Turma Principal=<%= ValorPrincipal %>>
                                    <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                    <Avaliacao></Avaliacao>
                                </Turma>
                        ListaTurma.Add(Turma)
                End Select
                ' This early return means none of the grade-building branches below run for this
                ' case.
                Return ListaTurma

            End If
        End If

        If ProgramaProfissional Then
            ' Unlike the first branch, the dictionary is used here without a Nothing check, so
            ' callers must pass one on the professional and recurrent paths.
            If ListaTurmaAgrupadasMISI.ContainsKey(IDTurma) Then
                Dim T As New InovarProfissionalDAL.DAL.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurma)(0)))
                CodigoTurmaMisi = EXP.ConstroiCodigoTurmaParaMISI(T.AnoLectivo, T.Pk_Turma, True)

            End If

            Dim Turma As XElement
            ' The professional absences dictionary feeds the period block and, for P3, the EX and
            ' FN blocks. Those two calls pass 0 where the regular path passes IDAno.
            Dim avaliacao As List(Of XElement) = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, ListaFaltasProfissional)
            Dim AvaliacaoFN As List(Of XElement) = Nothing
            Dim AvaliacaoEX As List(Of XElement) = Nothing
            If TipoAval = "P3" Then
                'As classificações finais P3 são guardadas como FNS (Periodo 3)
                AvaliacaoFN = Classificacoes_FN(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasProfissional, acores)
                AvaliacaoEX = Classificacoes_EX(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasProfissional, acores)
            End If
            ' Blocks are written in the order period, EX, FN. When TipoAval is not P3, the two
            ' Nothing lists add no content, so only the period grades remain.
            Turma = <Turma Principal="true">
                        <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                        <Avaliacao><%= avaliacao %><%= AvaliacaoEX %><%= AvaliacaoFN %></Avaliacao>
                    </Turma>

            ListaTurma.Add(Turma)

        ElseIf ProgramaRecorrente Then

            ' With SharedVars.nifIxrenix set, the student's recurrent enrolments for the export
            ' year are read from the database and each class gets its own entry. Without it, the
            ' Else branch writes a single entry for IDTurma.
            If SharedVars.nifIxrenix Then
                ' The query joins class, curricular offer, shift offer, enrolment line and
                ' enrolment. It filters by student, by SharedVars.AnoExportar and by
                ' ExportarAlunoMISI not being 0. DISTINCT removes repeats caused by several
                ' enrolment lines in the same class.
                Dim temp As DataTable = DAL.DB.Select("DISTINCT " & DAL.Matricula.Columns.Pk_Matricula, DAL.Turma.Columns.Fk_Ano, DAL.Turma.Columns.Pk_Turma).From(DAL.Turma.Schema) _
                                            .InnerJoin(DAL.OfertaCurricular.Fk_TurmaColumn, DAL.Turma.Pk_TurmaColumn) _
                                            .InnerJoin(DAL.OfertaTurno.Fk_OfertaCurricularColumn, DAL.OfertaCurricular.Pk_OfertaCurricularColumn) _
                                            .InnerJoin(DAL.LinhaMatricula.Fk_OfertaTurnoColumn, DAL.OfertaTurno.Pk_OfertaTurnoColumn) _
                                            .InnerJoin(DAL.Matricula.Pk_MatriculaColumn, DAL.LinhaMatricula.Fk_MatriculaColumn) _
                                            .Where(DAL.Matricula.Columns.Fk_Aluno).IsEqualTo(IDAluno) _
                                            .And(DAL.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar) _
                                            .And(DAL.Matricula.Columns.ExportarAlunoMISI).IsNotEqualTo(0) _
                                            .ExecuteDataSet().Tables(0)

                Dim anos As List(Of Integer) = temp.Distinct(Of Integer)(DAL.Turma.Columns.Fk_Ano)


                ' Max needs at least one row and throws InvalidOperationException on an empty
                ' list, so this path expects the student to have an exported recurrent enrolment.
                Dim max As Integer = anos.Select(Function(x) x).Max

                ' The principal class is the first row in the highest school year, with 0 if the
                ' key is missing. For example, rows (year 10, class 5) and (year 12, class 9) give
                ' max 12 and turma_principal 9. Class 9 is then written as "true" and class 5 as
                ' "false".
                Dim turma_principal As Integer = temp.Select(DAL.Turma.Columns.Fk_Ano + " = " & max).First.Try(DAL.Turma.Columns.Pk_Turma, CInt(0))

                For Each _reg As DataRow In temp.Rows

                    Dim MatriculaPK As Integer = _reg.Try(DAL.Matricula.Columns.Pk_Matricula, CInt(0))
                    Dim TurmaPk As Integer = _reg.Try(DAL.Turma.Columns.Pk_Turma, CInt(0))

                    ' Grades are read from each row's own enrolment key, so a student with two
                    ' enrolments gets each class graded from the matching enrolment.
                    Dim avaliacao As List(Of XElement) = Classificacoes(False, TipoAval, MatriculaPK, ListaClassificacoes, ListaFaltasRecorrente)
                    Dim AvaliacaoFN As List(Of XElement) = Nothing
                    Dim AvaliacaoEX As List(Of XElement) = Nothing
                    If ListaTurmaAgrupadasMISI.ContainsKey(TurmaPk) Then
                        Dim T As New InovarRecorrenteDAL.DAL.Turma(CInt(ListaTurmaAgrupadasMISI(TurmaPk)(0)))
                        CodigoTurmaMisi = EXP.ConstroiCodigoTurmaParaMISI(T.AnoLectivo, T.Pk_Turma, , , True)
                    Else
                        ' Without a grouping, the code is built from the export year and the row's
                        ' class key rather than from a loaded class object.
                        CodigoTurmaMisi = EXP.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, TurmaPk, , , True)
                    End If
                    If TipoAval = "P3" Then
                        'As classificações finais P3 são guardadas como FNS (Periodo 3)
                        AvaliacaoFN = Classificacoes_FN(False, True, 0, MatriculaPK, ListaClassificacoes, ListaFaltasRecorrente, acores)
                        AvaliacaoEX = Classificacoes_EX(False, True, 0, MatriculaPK, ListaClassificacoes, ListaFaltasRecorrente, acores)
                    End If

                    Dim principal As String = If(TurmaPk = turma_principal, "true", "false")

                    Dim Turma As XElement = <Turma Principal=<%= principal %>>
                                                <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                                <Avaliacao><%= avaliacao %><%= AvaliacaoEX %><%= AvaliacaoFN %></Avaliacao>
                                            </Turma>

                    ListaTurma.Add(Turma)
                Next
            Else

                Dim avaliacao As List(Of XElement) = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente)
                Dim AvaliacaoFN As List(Of XElement) = Nothing
                Dim AvaliacaoEX As List(Of XElement) = Nothing
                ' This applies the same grouping rule as the loop, but to IDTurma. When IDTurma is
                ' not a key, the caller's CodigoTurmaMisi is kept.
                If ListaTurmaAgrupadasMISI.ContainsKey(IDTurma) Then
                    Dim T As New InovarRecorrenteDAL.DAL.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurma)(0)))
                    CodigoTurmaMisi = EXP.ConstroiCodigoTurmaParaMISI(T.AnoLectivo, T.Pk_Turma, , , True)
                End If
                If TipoAval = "P3" Then
                    'As classificações finais P3 são guardadas como FNS (Periodo 3)
                    AvaliacaoFN = Classificacoes_FN(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                    AvaliacaoEX = Classificacoes_EX(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                End If

                Dim Turma As XElement = <Turma Principal="true">
                                            <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                            <Avaliacao><%= avaliacao %><%= AvaliacaoEX %><%= AvaliacaoFN %></Avaliacao>
                                        </Turma>

                ListaTurma.Add(Turma)
            End If
        Else


            ' On the regular path, absences are given as a new empty dictionary, so no absence
            ' data from the caller reaches these calls. The P3 calls pass False and IDAno where
            ' the program paths pass True and 0.
            Dim avaliacao As List(Of XElement) = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)))
            Dim AvaliacaoFN As List(Of XElement) = Nothing
            Dim AvaliacaoEX As List(Of XElement) = Nothing
            If TipoAval = "P3" Then
                'As classificações finais P3 são guardadas como FNS (Periodo 3)
                AvaliacaoFN = Classificacoes_FN(False, False, IDAno, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores)
                AvaliacaoEX = Classificacoes_EX(False, False, IDAno, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores)
            End If
            ' Principal comes from ValorPrincipal, so the entry is marked "false" when the service
            ' names a different principal class.
            Dim Turma As XElement = <Turma Principal=<%= ValorPrincipal %>>
                                        <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                        <Avaliacao><%= avaliacao %><%= AvaliacaoEX %><%= AvaliacaoFN %></Avaliacao>
                                    </Turma>

            ListaTurma.Add(Turma)
        End If
        Return ListaTurma
    End Function
    ''' <summary>
    ''' Builds a single &lt;Turma&gt; entry for an adult-education class, always marked principal.
    ''' Each MISI discipline code is graded once. P3 adds an EX block with empty grades and an FN
    ''' block that repeats the period grades.
    ''' </summary>
    Public Function InscricaoTurmaEFA(ByVal IDTurma As Integer, _
                                      ByVal IDMatricula As Integer, _
                                      ByVal DataMaxima As Date, _
                                      ByVal TipoAval As String, _
                                      ByVal CodigoTurmaMisi As String, _
                                      ByVal ListaDisciplinas As List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI)) As List(Of XElement)

        Dim EFA_SERVICE As New InovarServices.EducacaoFormacaoAdultos.EFAService

        Dim ListaTurma As New List(Of XElement)
        Dim ClassificacoesPeriodo As New List(Of XElement)
        Dim ClassificacoesEX As New List(Of XElement)

        ' Holds the codes already emitted, so a list with codes 101, 101, 205 produces two
        ' entries, and the first occurrence wins.
        Dim ListaDiscIncluidas As New List(Of Integer)

        For Each Disc In ListaDisciplinas
            If Not ListaDiscIncluidas.Contains(Disc.CodigoDisciplina_MISI) Then
                ListaDiscIncluidas.Add(Disc.CodigoDisciplina_MISI)
                Dim Classificacao As String = ""

                Dim AvaliacaoTMP As List(Of String)
                ' The service result is used only when it has exactly two items. The first is read
                ' as a date and the second as the grade.
                AvaliacaoTMP = EFA_SERVICE.DaAvaliacaoAlunosDisciplinaMIS(CStr(Disc.CodigoDisciplina_MISI), IDMatricula, IDTurma)

                If AvaliacaoTMP.Count = 2 Then
                    If Trim(AvaliacaoTMP(1)) <> "" Then
                        Classificacao = AvaliacaoTMP(1)
                        ' A grade dated after DataMaxima is dropped. If the first item is not a
                        ' date, or CDateMinha fails, the grade is kept because the exception is
                        ' swallowed.
                        If IsDate(AvaliacaoTMP(0)) Then
                            Try
                                If UtilService.CDateMinha(AvaliacaoTMP(0)) > DataMaxima Then
                                    Classificacao = ""
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
                ' Line breaks inside the stored grade are removed so the XML value stays on one
                ' line.
                Classificacao = Classificacao.Replace(Environment.NewLine, "")

                ' A grade of "0" is written as empty, and absence counts are always 0 for EFA.
                ClassificacoesPeriodo.Add(<Classificacoes>
                                              <Disciplina><%= Disc.CodigoDisciplina_MISI %></Disciplina>
                                              <Classificacao><%= Mid(If(Classificacao = "0", "", Classificacao), 1, 32) %></Classificacao>
                                              <FaltasJustificadas>0</FaltasJustificadas>
                                              <FaltasInjustificadas>0</FaltasInjustificadas>
                                          </Classificacoes>)

                ' EX entries mirror the disciplines with an empty grade, so each discipline also
                ' appears in the EX block.
                ClassificacoesEX.Add(<Classificacoes>
                                         <Disciplina><%= Disc.CodigoDisciplina_MISI %></Disciplina>
                                         <Classificacao></Classificacao>
                                         <FaltasJustificadas>0</FaltasJustificadas>
                                         <FaltasInjustificadas>0</FaltasInjustificadas>
                                     </Classificacoes>)
            End If
        Next

        Dim Avaliacao As New List(Of XElement)
        Dim AvaliacaoPeriodo As XElement = Nothing
        Dim AvaliacaoFinalEFA As XElement = Nothing
        Dim AvaliacaoEX As XElement = Nothing

        ' No grade blocks are written when the list is empty or TipoAval is blank. The <Turma> is
        ' still returned, with an empty <Avaliacao>. TipoAval must not be Nothing, since Trim is
        ' called on it.
        If ListaDisciplinas.Count > 0 AndAlso TipoAval.Trim <> "" Then

            AvaliacaoPeriodo = <AvaliacaoDesc>
                                   <TipoAval><%= TipoAval %></TipoAval>
                                   <%= ClassificacoesPeriodo %>
                               </AvaliacaoDesc>
            Avaliacao.Add(AvaliacaoPeriodo)


            If TipoAval = "P3" Then
                AvaliacaoEX = <AvaliacaoDesc>
                                  <TipoAval>EX</TipoAval>
                                  <%= ClassificacoesEX %>
                              </AvaliacaoDesc>
                Avaliacao.Add(AvaliacaoEX)

                ' FN repeats the period grades. The elements in ClassificacoesPeriodo already have
                ' a parent at this point, so LINQ to XML adds copies here and both AvaliacaoDesc
                ' keep their own children.
                AvaliacaoFinalEFA = <AvaliacaoDesc>
                                        <TipoAval>FN</TipoAval>
                                        <%= ClassificacoesPeriodo %>
                                    </AvaliacaoDesc>

                Avaliacao.Add(AvaliacaoFinalEFA)
            End If
        End If

        ' Principal is fixed at "true", and the code is cut to 32 characters as in InscricaoTurma.
        Dim TurmaEFA As XElement = <Turma Principal="true">
                                       <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                       <Avaliacao><%= Avaliacao %></Avaliacao>
                                   </Turma>

        ListaTurma.Add(TurmaEFA)

        ' The returned list always holds exactly one element.
        Return ListaTurma
    End Function

#End Region


End Class
