' Builds the XML fragments that carry one student's per-subject grades and absence counts into an
' export. InscricaoTurmaDecLei357 reads the enrolment's subjects from a service and wraps them in
' a single Turma element holding one or three AvaliacaoDesc blocks. Classificacoes and
' Classificacoes_FN read dictionaries, keyed by enrolment ID, that the caller fills beforehand,
' and emit one AvaliacaoDesc for a term or for the final evaluation. In every method a subject
' becomes a Classificacoes element with a Disciplina, a grade in which "0" is written as empty and
' which is cut to 32 characters, and two absence counts.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports InovarServices
Imports InovarServices.DALDTOs

Partial Public Class OldExport2324

    ''' <summary>
    ''' Always returns a one-item list holding a Turma element, even when the service returns no
    ''' subjects. In that case the Avaliacao child is simply empty.
    ''' </summary>
    Public Function InscricaoTurmaDecLei357(ByVal IDMatricula As Integer, ByVal DataMaxima As Date, ByVal TipoAval As String, ByVal CodigoTurmaMisi As String) As List(Of XElement)


        Dim MatriculaService As New EnsinoBasico.MatriculasNovoLayoutService
        Dim Resultado As New List(Of XElement)
        Dim ResultadoClassificoesP2 As New List(Of XElement)
        Dim ResultadoClassificoesFinal As New List(Of XElement)

        Dim ListaAvaliacoes As New List(Of Integer)

        ' Set inside the loop, so it is True only when at least one subject came back; the
        ' AvaliacaoDesc blocks are built only then.
        Dim VerifAval As Boolean = False

        For Each DisciplinasMatricula As DTOMatriculaDecLei357Disciplina In MatriculaService.DaListaDisciplinasMatriculaDecLei357(IDMatricula)
            VerifAval = True
            Dim ResultadoInsc As XElement = Nothing
            ' Strings.Trim returns an empty string for Nothing, so a missing Parametro_MISI and a
            ' blank one both produce a Disciplina without the Parametro attribute.
            If Trim(DisciplinasMatricula.Parametro_MISI) <> "" Then
                Dim Parametro As XElement = <Disciplina Parametro=<%= DisciplinasMatricula.Parametro_MISI %>><%= DisciplinasMatricula.Codigo_MISI %></Disciplina>
                ResultadoInsc = Parametro
            Else
                ResultadoInsc = <Disciplina><%= DisciplinasMatricula.Codigo_MISI %></Disciplina>
            End If

            ' A grade of "0" is written as an empty Classificacao, and Mid keeps at most the first
            ' 32 characters, so a 40-character value is cut to 32. Absences are fixed at zero in
            ' this layout.
            Dim ClassificacaoAvaliacao As XElement = <Classificacoes>
                                                         <%= ResultadoInsc %>
                                                         <Classificacao><%= Mid(If(DisciplinasMatricula.Nota_Avaliacao = "0", "", DisciplinasMatricula.Nota_Avaliacao), 1, 32) %></Classificacao>
                                                         <FaltasJustificadas>0</FaltasJustificadas>
                                                         <FaltasInjustificadas>0</FaltasInjustificadas>
                                                     </Classificacoes>
            ResultadoClassificoesFinal.Add(ClassificacaoAvaliacao)

            ' Same subject element with an empty grade. It is used only for the EX block.
            ' ResultadoInsc already has a parent at this point, so LINQ to XML embeds a copy of it
            ' here instead of moving it.
            Dim ClassificacaoVazia As XElement = <Classificacoes>
                                                     <%= ResultadoInsc %>
                                                     <Classificacao></Classificacao>
                                                     <FaltasJustificadas>0</FaltasJustificadas>
                                                     <FaltasInjustificadas>0</FaltasInjustificadas>
                                                 </Classificacoes>
            ResultadoClassificoesP2.Add(ClassificacaoVazia)
        Next


        Dim ListaTipoAvaliacao As New List(Of XElement)
        Dim ResultadoAvaliacoes As XElement = Nothing
        Dim ResultadoAvaliacoes_FN As XElement = Nothing
        Dim ResultadoAvaliacoes_EX As XElement = Nothing

        If VerifAval Then
            ResultadoAvaliacoes = <AvaliacaoDesc>
                                      <TipoAval><%= TipoAval %></TipoAval>
                                      <%= ResultadoClassificoesFinal %>
                                  </AvaliacaoDesc>
            ListaTipoAvaliacao.Add(ResultadoAvaliacoes)

            ' For "P3" three blocks are produced, in the order P3, EX, FN. For example, two
            ' subjects give three AvaliacaoDesc elements with two Classificacoes each. EX carries
            ' empty grades, and FN repeats the P3 grades. Any other TipoAval gives only its own
            ' block.
            If TipoAval = "P3" Then
                ResultadoAvaliacoes_EX = <AvaliacaoDesc>
                                             <TipoAval>EX</TipoAval>
                                             <%= ResultadoClassificoesP2 %>
                                         </AvaliacaoDesc>
                ListaTipoAvaliacao.Add(ResultadoAvaliacoes_EX)

                ' The elements in ResultadoClassificoesFinal are already parented by the first
                ' block, so this second embedding adds copies and leaves the P3 block intact.
                ResultadoAvaliacoes_FN = <AvaliacaoDesc>
                                             <TipoAval>FN</TipoAval>
                                             <%= ResultadoClassificoesFinal %>
                                         </AvaliacaoDesc>
                ListaTipoAvaliacao.Add(ResultadoAvaliacoes_FN)

            End If
        End If

        ' Turma_ID is cut to 32 characters like the grades are.
        Dim ResultadoTurmasInsc As XElement = <Turma Principal="true">
                                                  <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                                  <Avaliacao><%= ListaTipoAvaliacao %></Avaliacao>
                                              </Turma>

        Resultado.Add(ResultadoTurmasInsc)

        Return Resultado


    End Function

    ''' <summary>
    ''' Returns an empty list, or a list with one AvaliacaoDesc for the given term. ListaFaltas
    ''' supplies per-subject absences only for students who are not in the first cycle.
    ''' </summary>
    Public Function Classificacoes(ByVal AlunosPrimeiroCiclo As Boolean, ByVal TipoAval As String, ByVal IDMatricula As Integer, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)

        Dim Resultado As New List(Of XElement)
        Dim ResultadoClassificoes As New List(Of XElement)


        Dim Periodo As Integer = 0
        ' The term number is used only to match absence records. A TipoAval other than P1, P2 or
        ' P3 leaves Periodo at 0, so only absence records stored with period 0 would be counted.
        Select Case TipoAval
            Case "P1"
                Periodo = 1
            Case "P2"
                Periodo = 2
            Case "P3"
                Periodo = 3
        End Select


        ' A missing enrolment key or a blank TipoAval both give an empty list. `And` evaluates
        ' both sides, but neither side can fail here.
        If ListaClassificacoes.ContainsKey(IDMatricula) And Trim(TipoAval) <> "" Then

            Dim classificao As XElement = Nothing
            Dim TemDisciplinas As Boolean = False
            For Each ClassificacaoAluno As DTOClassificacoesMISI In ListaClassificacoes(IDMatricula)
                ' Rows with a blank MISI code or the code "0" are skipped entirely and do not
                ' count towards TemDisciplinas.
                If Not (Trim(ClassificacaoAluno.CodMISI_Disc) = "" Or ClassificacaoAluno.CodMISI_Disc = "0") Then
                    ' When AlunosPrimeiroCiclo is True, only rows whose FK_Disciplina is 4, 5 or
                    ' 168 are exported; otherwise every row with a code is exported.
                    If AlunosPrimeiroCiclo = False OrElse {4, 5, 168}.Contains(ClassificacaoAluno.FK_Disciplina) Then
                        TemDisciplinas = True

                        Dim Disciplina As XElement = Nothing
                        Dim Averbamento As XElement = Nothing

                        If Trim(ClassificacaoAluno.Parametro_Disciplina) <> "" Then
                            Dim ParametroDisc As XElement = <Disciplina Parametro=<%= ClassificacaoAluno.Parametro_Disciplina %>><%= ClassificacaoAluno.CodMISI_Disc %></Disciplina>
                            Disciplina = ParametroDisc
                        Else
                            Dim DiscAux As XElement = <Disciplina><%= ClassificacaoAluno.CodMISI_Disc %></Disciplina>
                            Disciplina = DiscAux
                        End If

                        ' The Averbamento element is built only when FK_Alinea is non-zero, with
                        ' text of up to 255 characters. When it stays Nothing, the embedded
                        ' expression adds no node.
                        If ClassificacaoAluno.FK_Alinea <> 0 Then
                            Dim ParaAverbamento As XElement = <Averbamento><%= Mid(ClassificacaoAluno.Alinea_Disciplina, 1, 255) %></Averbamento>
                            Averbamento = ParaAverbamento
                        End If

                        Dim Justificadas As Integer = 0
                        Dim Injustificadas As Integer = 0


                        ' Absences add up every record with the same FK_MatrizCurricular and the
                        ' matching term. For example, two period-2 records with 3 and 4 justified
                        ' absences give 7. First-cycle students always report 0.
                        If AlunosPrimeiroCiclo = False Then
                            If ListaFaltas.ContainsKey(IDMatricula) Then
                                For Each FaltasAluno As DTOFaltasMISI In ListaFaltas(IDMatricula)
                                    If FaltasAluno.FK_MatrizCurricular = ClassificacaoAluno.FK_MatrizCurricular AndAlso FaltasAluno.Periodo_Lectivo = Periodo Then
                                        Justificadas += FaltasAluno.Faltas_Justificadas
                                        Injustificadas += FaltasAluno.Faltas_Injustificadas
                                    End If
                                Next
                            End If
                        End If

                        ' A grade starting with "-" is blanked. The new value is written back into
                        ' the DTO held in the caller's dictionary, so later readers of that entry
                        ' see the empty value.
                        If If(ClassificacaoAluno.Nota_Disciplina, "").StartsWith("-") Then ClassificacaoAluno.Nota_Disciplina = ""

                        ' IIf caps each absence count at 300; for example, 412 injustified
                        ' absences are written as 300.
                        Dim ClassificacaoDisciplina As XElement = <Classificacoes>
                                                                      <%= Disciplina %>
                                                                      <Classificacao><%= Mid(If(ClassificacaoAluno.Nota_Disciplina = "0", "", ClassificacaoAluno.Nota_Disciplina), 1, 32) %></Classificacao>
                                                                      <%= Averbamento %>
                                                                      <FaltasJustificadas><%= IIf(Justificadas > 300, 300, Justificadas) %></FaltasJustificadas>
                                                                      <FaltasInjustificadas><%= IIf(Injustificadas > 300, 300, Injustificadas) %></FaltasInjustificadas>
                                                                  </Classificacoes>
                        ResultadoClassificoes.Add(ClassificacaoDisciplina)
                    End If
                End If
            Next
            ' Without any qualifying subject no AvaliacaoDesc is produced, so the caller receives
            ' an empty list instead of an empty block.
            If TemDisciplinas = True AndAlso Trim(TipoAval) <> "" Then
                classificao = <AvaliacaoDesc>
                                  <TipoAval><%= TipoAval %></TipoAval>
                                  <%= ResultadoClassificoes %>
                              </AvaliacaoDesc>
                Resultado.Add(classificao)
            End If

        End If

        Return Resultado
    End Function

    ''' <summary>
    ''' Builds the final ("FN") evaluation block. Year, enrolment and class are loaded through their
    ''' DAL constructors before the dictionary check, so they are read even when the enrolment has
    ''' no classifications.
    ''' </summary>
    Public Function Classificacoes_FN(ByVal AlunosPrimeiroCiclo As Boolean, ByVal Profissional As Boolean, ByVal IdAno As Integer, ByVal IDMatricula As Integer, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores As Boolean) As List(Of XElement)

        Dim ResultadoClassificoes As New List(Of XElement)
        Dim Resultado As New List(Of XElement)
        Dim TipoAval As String = "FN"


        Dim AnoEscolar = New InovarDal.DALIDENT.NomeAnoEscolar(IdAno)
        Dim MatriculaAluno = New InovarDal.DALENSINOBASICO.Matricula(IDMatricula)
        Dim TurmaAluno = New InovarDal.DALENSINOBASICO.Turma(MatriculaAluno.Fk_Turma)

        Dim ExamesService As New EnsinoBasico.ExamesService

        If ListaClassificacoes.ContainsKey(IDMatricula) Then
            Dim TemDisciplinas As Boolean = False
            For Each Classificacoes As DTOClassificacoesMISI In ListaClassificacoes(IDMatricula)
                If Not (Trim(Classificacoes.CodMISI_Disc) = "" Or Classificacoes.CodMISI_Disc = "0") Then
                    If AlunosPrimeiroCiclo = False OrElse {4, 5, 168}.Contains(Classificacoes.FK_Disciplina) Then
                        TemDisciplinas = True
                        Dim Disciplina As XElement = Nothing
                        Dim Averbamento As XElement = Nothing

                        If Trim(Classificacoes.Parametro_Disciplina) <> "" Then
                            Dim ParametroDisc As XElement = <Disciplina Parametro=<%= Classificacoes.Parametro_Disciplina %>><%= Classificacoes.CodMISI_Disc %></Disciplina>
                            Disciplina = ParametroDisc
                        Else
                            Dim DiscAux As XElement = <Disciplina><%= Classificacoes.CodMISI_Disc %></Disciplina>
                            Disciplina = DiscAux
                        End If

                        ' The subject grade is the default. Select Case True takes the first case
                        ' that holds, so Profissional wins over the year checks. With Profissional
                        ' and IdAno 8, the raw exam grade is used.
                        Dim NotaFinal As String = If(Classificacoes.Nota_Disciplina, "")

                        Select Case True
                            Case Profissional
                                NotaFinal = If(Classificacoes.Nota_Exame, "")
                            ' In year 13 the score from ExamesService replaces the subject grade
                            ' only for FK_Disciplina 4, 5 or 168; the other subjects keep
                            ' Nota_Disciplina.
                            Case IdAno = 13
                                If {4, 5, 168}.Contains(Classificacoes.FK_Disciplina) Then
                                    NotaFinal = (New GLOBAL_.UtilService).TryGetValue(Of String)(ExamesService.GetFinalScoreByMatricula(Classificacoes.Nota_Exame, Classificacoes.NotaExameFaseDois, acores, AnoEscolar.Fk_NivelEnsino, Classificacoes.Externo, TurmaAluno.AnoLectivo, MatriculaAluno.Pk_Matricula, Classificacoes.FK_Disciplina, Classificacoes.PK_GrupoOpcaoDisciplinar), "")

                                End If
                            ' In year 8 every subject takes the score from ExamesService, passed
                            ' through TryGetValue with "" as the fallback argument. Years other
                            ' than 8 and 13 keep the subject grade.
                            Case IdAno = 8
                                NotaFinal = (New GLOBAL_.UtilService).TryGetValue(Of String)(ExamesService.GetFinalScoreByMatricula(Classificacoes.Nota_Exame, Classificacoes.NotaExameFaseDois, acores, AnoEscolar.Fk_NivelEnsino, Classificacoes.Externo, TurmaAluno.AnoLectivo, MatriculaAluno.Pk_Matricula, Classificacoes.FK_Disciplina, Classificacoes.PK_GrupoOpcaoDisciplinar), "")

                            Case Else

                        End Select

                        Dim Justificadas As Integer = 0
                        Dim Injustificadas As Integer = 0

                        If AlunosPrimeiroCiclo = False Then
                            If ListaFaltas.ContainsKey(IDMatricula) Then
                                For Each FaltasAluno As DTOFaltasMISI In ListaFaltas(IDMatricula)
                                    ' Unlike the term method, absences here add up every record
                                    ' for the subject with a period of 3 or less, which also
                                    ' includes period 0. For example, 2, 5 and 1 justified
                                    ' absences over three terms give 8.
                                    If FaltasAluno.FK_MatrizCurricular = Classificacoes.FK_MatrizCurricular And FaltasAluno.Periodo_Lectivo <= 3 Then
                                        Justificadas += FaltasAluno.Faltas_Justificadas
                                        Injustificadas += FaltasAluno.Faltas_Injustificadas
                                    End If
                                Next
                            End If
                        End If

                        ' The blanking applies only to the local NotaFinal, so the DTO in the
                        ' dictionary is left unchanged here.
                        If NotaFinal.StartsWith("-") Then NotaFinal = ""

                        ' Averbamento is never assigned in this method, so the final block carries
                        ' no Averbamento element.
                        Dim classificao As XElement = <Classificacoes>
                                                          <%= Disciplina %>
                                                          <Classificacao><%= Mid(If(NotaFinal = "0", "", NotaFinal), 1, 32) %></Classificacao>
                                                          <%= Averbamento %>
                                                          <FaltasJustificadas><%= IIf(Justificadas > 300, 300, Justificadas) %></FaltasJustificadas>
                                                          <FaltasInjustificadas><%= IIf(Injustificadas > 300, 300, Injustificadas) %></FaltasInjustificadas>
                                                      </Classificacoes>
                        ResultadoClassificoes.Add(classificao)
                    End If
                End If
            Next
            ' As in the term method, no FN block is produced when no subject qualified.
            If TemDisciplinas = True Then

                Dim ResultadoAvaliacoes As XElement = <AvaliacaoDesc>
                                                          <TipoAval><%= TipoAval %></TipoAval>
                                                          <%= ResultadoClassificoes %>
                                                      </AvaliacaoDesc>
                Resultado.Add(ResultadoAvaliacoes)

            End If
        End If

        Return Resultado
    End Function

End Class
