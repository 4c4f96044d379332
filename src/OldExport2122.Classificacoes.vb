' Builds the grade and absence fragments of an XML export for one enrolment, as lists of LINQ to
' XML elements that the caller places into a larger document. InscricaoTurmaDecLei357 returns one
' Turma element whose Avaliacao holds AvaliacaoDesc blocks built from a service's subject list.
' Classificacoes and Classificacoes_FN read the same two caller-built dictionaries keyed by
' enrolment id, one of grade rows and one of absence rows, and return at most one AvaliacaoDesc
' block. Every Classificacoes entry has the same shape: a Disciplina element, a grade cut to 32
' characters with "0" written as empty, and two absence counts.
Imports InovarDal.DALENSINOBASICO
Imports InovarServices.EnsinoBasico
Imports InovarDal.DALIDENT
Imports InovarDal.DALENSINOSUPERIOR
Imports InovarDal.DALCONTRATOS
Imports System.Data.SqlClient
Imports InovarServices
Imports InovarDal.DALCOM
Imports InovarDal.DALIDENT.AlunoBE
Imports System.Math
Imports InovarServices.GLOBAL_

Partial Public Class OldExport2122

    ''' <summary>
    ''' Returns a list with exactly one Turma element, even when the enrolment has no subjects; in
    ''' that case its Avaliacao element is empty.
    ''' </summary>
    Public Function InscricaoTurmaDecLei357(ByVal IDMatricula As Integer,
                                           ByVal DataMaxima As Date,
                                           ByVal TipoAval As String,
                                           ByVal CodigoTurmaMisi As String) As List(Of XElement)



        Dim ServiceMatriculas As New MatriculasNovoLayoutService
        Dim ContentsAvaliacoes As List(Of XElement) = New List(Of XElement)
        Dim ContentsClassificacoesFormativas As New List(Of XElement)
        Dim ContentsClassificacoesFinais As New List(Of XElement)
        Dim ListaDisciplinas As New List(Of Integer)
        Dim TemDisciplinas As Boolean = False


        ' Each subject row adds one entry to both the final list and the formative list, so the
        ' two lists always have the same length and order.
        For Each DisciplinaMatricula In ServiceMatriculas.DaListaDisciplinasMatriculaDecLei357(IDMatricula)

            TemDisciplinas = True

            Dim ElementoDisciplina As XElement = Nothing

            ' The Parametro attribute is written only when the subject's parameter is non-blank
            ' after trimming; otherwise the Disciplina element holds just the code.
            If Trim(DisciplinaMatricula.Parametro_MISI) <> "" Then
                ElementoDisciplina = <Disciplina Parametro=<%= DisciplinaMatricula.Parametro_MISI %>>
                                         <%= DisciplinaMatricula.Codigo_MISI %>
                                     </Disciplina>
            Else

                ElementoDisciplina = <Disciplina>
                                         <%= DisciplinaMatricula.Codigo_MISI %>
                                     </Disciplina>
            End If

            ' Absences are always written as 0 here. A grade of "0" becomes an empty
            ' Classificacao, so "0" → "" while "14" → "14".
            ContentsClassificacoesFinais.Add(<Classificacoes>
                                                 <%= ElementoDisciplina %>
                                                 <Classificacao>
                                                     <%= Mid(If(DisciplinaMatricula.Nota_Avaliacao = "0", "", DisciplinaMatricula.Nota_Avaliacao), 1, 32) %>
                                                 </Classificacao>
                                                 <FaltasJustificadas>0</FaltasJustificadas>
                                                 <FaltasInjustificadas>0</FaltasInjustificadas>
                                             </Classificacoes>)

            ' ElementoDisciplina already belongs to the final entry, so this entry gets a clone of
            ' it. The empty Classificacao here is what the EX block reports for every subject.
            ContentsClassificacoesFormativas.Add(<Classificacoes>
                                                     <%= ElementoDisciplina %>
                                                     <Classificacao></Classificacao>
                                                     <FaltasJustificadas>0</FaltasJustificadas>
                                                     <FaltasInjustificadas>0</FaltasInjustificadas>
                                                 </Classificacoes>)

        Next

        Dim ClassAvaliacaoDesc As New List(Of XElement)
        Dim ClassAvaliacoesDescFinal As XElement = Nothing
        Dim ClassAvaliacoesDescFormativa As XElement = Nothing
        Dim ClassAvaliacoesDescexFINAL As XElement = Nothing

        ' With no subject rows, no AvaliacaoDesc block is produced at all, not even an empty one.
        If TemDisciplinas Then
            ClassAvaliacoesDescFinal = <AvaliacaoDesc>
                                           <TipoAval><%= TipoAval %></TipoAval>
                                           <%= ContentsClassificacoesFinais %>
                                       </AvaliacaoDesc>
            ClassAvaliacaoDesc.Add(ClassAvaliacoesDescFinal)

            ' For P3, three blocks are emitted in this order: P3 with the grades, EX with empty
            ' grades, and FN repeating the P3 grades.
            If TipoAval = "P3" Then
                ClassAvaliacoesDescexFINAL = <AvaliacaoDesc>
                                                 <TipoAval>EX</TipoAval>
                                                 <%= ContentsClassificacoesFormativas %>
                                             </AvaliacaoDesc>
                ClassAvaliacaoDesc.Add(ClassAvaliacoesDescexFINAL)

                ' The final entries already have the P3 block as their parent, so adding them here
                ' places copies in the FN block and leaves the P3 block intact.
                ClassAvaliacoesDescFormativa = <AvaliacaoDesc>
                                                   <TipoAval>FN</TipoAval>
                                                   <%= ContentsClassificacoesFinais %>
                                               </AvaliacaoDesc>
                ClassAvaliacaoDesc.Add(ClassAvaliacoesDescFormativa)
            End If

        End If

        ' The class code is cut to its first 32 characters, and the same cut is applied to every
        ' Classificacao value in this file.
        Dim Turma = <Turma Principal="true">
                        <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                        <Avaliacao>
                            <%= ClassAvaliacaoDesc %>
                        </Avaliacao>
                    </Turma>

        ContentsAvaliacoes.Add(Turma)


        Return ContentsAvaliacoes

    End Function

    ''' <summary>
    ''' Builds one AvaliacaoDesc block for a period, using the grade rows and absence rows stored
    ''' under IDMatricula. Returns an empty list when the enrolment has no grade rows, when TipoAval
    ''' is blank, or when every row is skipped.
    ''' </summary>
    Public Function Classificacoes(ByVal AlunosPrimeiroCiclo As Boolean, ByVal TipoAval As String, ByVal IDMatricula As Integer, ByVal ListaClassificacoes As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOClassificacoesMISI)), ByVal ListaFaltas As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOFaltasMISI))) As List(Of XElement)

        Dim Conteudos As New List(Of XElement)
        Dim ClassificacoesAula As New List(Of XElement)

        ' Maps P1, P2 and P3 to periods 1 to 3. Any other TipoAval leaves the period at 0, so only
        ' absence rows whose Periodo_Lectivo is 0 are counted.
        Dim TipoAvaliPeriodo As Integer = 0

        Select Case TipoAval
            Case "P1"
                TipoAvaliPeriodo = 1

            Case "P2"
                TipoAvaliPeriodo = 2
            Case "P3"
                TipoAvaliPeriodo = 3
        End Select


        ' The block is keyed on the enrolment's presence in the dictionary, so an enrolment
        ' missing from ListaClassificacoes yields no output.
        If ListaClassificacoes.ContainsKey(IDMatricula) And Trim(TipoAval) <> "" Then

            Dim TemDisciplinas As Boolean = False

            Dim ElementoDisciplina As XElement = Nothing

            For Each ClassifAlunoDisc In ListaClassificacoes(IDMatricula)

                ' Rows with a blank code or the code "0" are skipped and do not count toward
                ' TemDisciplinas.
                If Trim(ClassifAlunoDisc.CodMISI_Disc) = "" Or ClassifAlunoDisc.CodMISI_Disc = "0" Then
                    Continue For
                End If

                If AlunosPrimeiroCiclo Then
                    ' For first-cycle students only the disciplines with ids 4, 5 and 168 are
                    ' exported; every other row is skipped.
                    If Not {4, 5, 168}.Contains(ClassifAlunoDisc.FK_Disciplina) Then
                        Continue For
                    End If
                End If


                TemDisciplinas = True

                ElementoDisciplina = Nothing
                Dim Alinea As XElement = Nothing

                If Trim(ClassifAlunoDisc.Parametro_Disciplina) <> "" Then
                    ElementoDisciplina = <Disciplina Parametro=<%= ClassifAlunoDisc.Parametro_Disciplina %>>
                                             <%= ClassifAlunoDisc.CodMISI_Disc %>
                                         </Disciplina>
                Else

                    ElementoDisciplina = <Disciplina>
                                             <%= ClassifAlunoDisc.CodMISI_Disc %>
                                         </Disciplina>
                End If

                ' The Averbamento element is added only when FK_Alinea is non-zero, and its text
                ' is cut to 255 characters.
                If ClassifAlunoDisc.FK_Alinea <> 0 Then
                    Alinea = <Averbamento><%= Mid(ClassifAlunoDisc.Alinea_Disciplina, 1, 255) %></Averbamento>
                End If

                Dim FaltasJust As Integer = 0
                Dim FaltasInjust As Integer = 0

                ' First-cycle entries always report 0 absences. Otherwise every absence row with
                ' the same curricular-matrix id and period is summed; rows of 3 and 4 justified
                ' absences give 7.
                If Not AlunosPrimeiroCiclo Then
                    If ListaFaltas.ContainsKey(IDMatricula) Then
                        For Each Falta In ListaFaltas(IDMatricula)
                            If Falta.FK_MatrizCurricular = ClassifAlunoDisc.FK_MatrizCurricular AndAlso Falta.Periodo_Lectivo = TipoAvaliPeriodo Then
                                FaltasJust += Falta.Faltas_Justificadas
                                FaltasInjust += Falta.Faltas_Injustificadas
                            End If
                        Next
                    End If
                End If

                ' A grade starting with a minus sign is written as empty, so "-1" → "".
                If ClassifAlunoDisc.Nota_Disciplina IsNot Nothing AndAlso ClassifAlunoDisc.Nota_Disciplina.StartsWith("-") Then
                    ClassifAlunoDisc.Nota_Disciplina = ""
                End If

                ' When Alinea is Nothing the embedded expression adds no element. Each absence
                ' count is capped at 300: a total of 412 is written as 300.
                Dim Classificacao = <Classificacoes>
                                        <%= ElementoDisciplina %>
                                        <Classificacao>
                                            <%= Mid(If(ClassifAlunoDisc.Nota_Disciplina = "0", "", ClassifAlunoDisc.Nota_Disciplina), 1, 32) %>
                                        </Classificacao>
                                        <%= Alinea %>
                                        <FaltasJustificadas><%= IIf(FaltasJust > 300, 300, FaltasJust) %></FaltasJustificadas>
                                        <FaltasInjustificadas><%= IIf(FaltasInjust > 300, 300, FaltasInjust) %></FaltasInjustificadas>
                                    </Classificacoes>

                ClassificacoesAula.Add(Classificacao)

            Next

            ' TemDisciplinas is set only after a row passes both skip checks, so a list of nothing
            ' but skipped rows produces no block.
            If TemDisciplinas Then
                If Trim(TipoAval) <> "" Then
                    Dim AvaliacaoDesc = <AvaliacaoDesc>
                                            <TipoAval><%= TipoAval %></TipoAval>
                                            <%= ClassificacoesAula %>
                                        </AvaliacaoDesc>
                    Conteudos.Add(AvaliacaoDesc)
                End If
            End If

        End If

        Return Conteudos

    End Function

    ''' <summary>
    ''' Builds the FN block for an enrolment, using the same grade and absence dictionaries as
    ''' Classificacoes. The grade is chosen from the course type and the school year, and the
    ''' absences are summed over all periods up to 3.
    ''' </summary>
    Public Function Classificacoes_FN(ByVal AlunosPrimeiroCiclo As Boolean, ByVal Profissional As Boolean, ByVal IdAno As Integer, ByVal IDMatricula As Integer, ByVal ListaClassificacoes As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOClassificacoesMISI)), ByVal ListaFaltas As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOFaltasMISI)), acores As Boolean) As List(Of XElement)

        Dim Conteudos As New List(Of XElement)
        Dim ClassificacoesAula As New List(Of XElement)

        Dim TipoAval As String = "FN"

        ' The school year, the enrolment and its class are loaded once per call. They supply the
        ' teaching level, the school year and the enrolment key passed to the exam score service.
        Dim anoEscolar = New NomeAnoEscolar(IdAno)
        Dim matriculaAluno = New InovarDal.DALENSINOBASICO.Matricula(IDMatricula)
        Dim turmaAluno = New Turma(matriculaAluno.Fk_Turma)

        Dim serviceExames = New InovarServices.EnsinoBasico.ExamesService()

        If ListaClassificacoes.ContainsKey(IDMatricula) Then

            Dim TemDisciplinas As Boolean = False

            Dim ElementoDisciplina As XElement = Nothing

            For Each ClassifAlunoDisc In ListaClassificacoes(IDMatricula)

                If Trim(ClassifAlunoDisc.CodMISI_Disc) = "" Or ClassifAlunoDisc.CodMISI_Disc = "0" Then
                    Continue For
                End If

                If AlunosPrimeiroCiclo Then
                    If Not {4, 5, 168}.Contains(ClassifAlunoDisc.FK_Disciplina) Then
                        Continue For
                    End If
                End If


                TemDisciplinas = True

                ElementoDisciplina = Nothing
                Dim Alinea As XElement = Nothing

                If Trim(ClassifAlunoDisc.Parametro_Disciplina) <> "" Then
                    ElementoDisciplina = <Disciplina Parametro=<%= ClassifAlunoDisc.Parametro_Disciplina %>>
                                             <%= ClassifAlunoDisc.CodMISI_Disc %>
                                         </Disciplina>
                Else

                    ElementoDisciplina = <Disciplina>
                                             <%= ClassifAlunoDisc.CodMISI_Disc %>
                                         </Disciplina>
                End If

                ' By default the exported grade is the subject grade, with a null grade treated as
                ' empty.
                Dim scoreDiscipInSave As String = If(ClassifAlunoDisc.Nota_Disciplina Is Nothing, "", ClassifAlunoDisc.Nota_Disciplina)

                'Profissional / 13 / 8
                Select Case True
                    ' Select Case True takes the first case that is true, so a professional course
                    ' always uses the exam grade, whatever IdAno is.
                    Case Profissional 'profissional
                        scoreDiscipInSave = If(ClassifAlunoDisc.Nota_Exame Is Nothing, "", ClassifAlunoDisc.Nota_Exame)
                    ' For year 13 only disciplines 4, 5 and 168 get a score from the exam service;
                    ' other disciplines keep the subject grade chosen above.
                    Case IdAno = 13
                        If {4, 5, 168}.Contains(ClassifAlunoDisc.FK_Disciplina) Then

                            ' The exam grade, the second-phase exam grade, the acores flag, the
                            ' teaching level, the external flag, the school year, the enrolment
                            ' and the discipline option group are all passed on to the service.
                            Dim score = serviceExames.GetFinalScoreByMatricula(ClassifAlunoDisc.Nota_Exame, ClassifAlunoDisc.NotaExameFaseDois, acores, anoEscolar.Fk_NivelEnsino, ClassifAlunoDisc.Externo, turmaAluno.AnoLectivo,
                                                                                matriculaAluno.Pk_Matricula, ClassifAlunoDisc.FK_Disciplina, ClassifAlunoDisc.PK_GrupoOpcaoDisciplinar)

                            scoreDiscipInSave = New UtilService().TryGetValue(Of String)(score, "") 'manter a logica de mostrar exame, mesmo tendo-o chumbado
                        End If
                    ' For year 8 every exported discipline takes its score from the exam service.
                    ' The fallback of "" is used when TryGetValue cannot give a String.
                    Case IdAno = 8
                        Dim score = serviceExames.GetFinalScoreByMatricula(ClassifAlunoDisc.Nota_Exame, ClassifAlunoDisc.NotaExameFaseDois, acores, anoEscolar.Fk_NivelEnsino, ClassifAlunoDisc.Externo, turmaAluno.AnoLectivo,
                                                                               matriculaAluno.Pk_Matricula, ClassifAlunoDisc.FK_Disciplina, ClassifAlunoDisc.PK_GrupoOpcaoDisciplinar)

                        scoreDiscipInSave = New UtilService().TryGetValue(Of String)(score, "")
                            'manter a logica de mostrar exame, mesmo tendo-o chumbado
                End Select

                Dim FaltasJust As Integer = 0
                Dim FaltasInjust As Integer = 0

                ' Unlike Classificacoes, this sums absences from every row with the same
                ' curricular-matrix id and a period of 3 or less. Periods 1, 2 and 3 with 2, 0 and
                ' 5 unjustified absences give 7.
                If Not AlunosPrimeiroCiclo Then
                    If ListaFaltas.ContainsKey(IDMatricula) Then
                        For Each Falta In ListaFaltas(IDMatricula)
                            If Falta.FK_MatrizCurricular = ClassifAlunoDisc.FK_MatrizCurricular And Falta.Periodo_Lectivo <= 3 Then
                                FaltasJust += Falta.Faltas_Justificadas
                                FaltasInjust += Falta.Faltas_Injustificadas
                            End If
                        Next
                    End If
                End If

                ' This runs after the score choice, so a negative exam score is written as empty
                ' just like a negative subject grade.
                If scoreDiscipInSave.StartsWith("-") Then
                    scoreDiscipInSave = ""
                End If

                ' Alinea is never assigned in this method, so no Averbamento element is written
                ' for FN entries.
                Dim Classificacao = <Classificacoes>
                                        <%= ElementoDisciplina %>
                                        <Classificacao>
                                            <%= Mid(If(scoreDiscipInSave = "0", "", scoreDiscipInSave), 1, 32) %>
                                        </Classificacao>
                                        <%= Alinea %>
                                        <FaltasJustificadas><%= IIf(FaltasJust > 300, 300, FaltasJust) %></FaltasJustificadas>
                                        <FaltasInjustificadas><%= IIf(FaltasInjust > 300, 300, FaltasInjust) %></FaltasInjustificadas>
                                    </Classificacoes>

                ClassificacoesAula.Add(Classificacao)

            Next

            ' TipoAval is fixed to FN here, so only TemDisciplinas decides whether the block is emitted.
            If TemDisciplinas Then
                Dim AvaliacaoDesc = <AvaliacaoDesc>
                                        <TipoAval><%= TipoAval %></TipoAval>
                                        <%= ClassificacoesAula %>
                                    </AvaliacaoDesc>
                Conteudos.Add(AvaliacaoDesc)
            End If

        End If


        Return Conteudos

    End Function


End Class
