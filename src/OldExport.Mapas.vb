' Builds the XML Turma elements that describe one enrolment's classes and their evaluation data,
' using LINQ to XML literals. InscricaoTurma picks a branch from the evaluation type and the
' professional and recurrent flags. Ungraded entries get an empty Avaliacao; graded ones embed the
' lists from Classificacoes and, for P3, from Classificacoes_FN and Classificacoes_EX.
' InscricaoTurmaEFA instead groups per-discipline grades into AvaliacaoDesc blocks and returns
' exactly one Turma. In both methods, class codes come from ConstroiCodigoTurmaParaMISI or the
' caller, a class listed in ListaTurmaAgrupadasMISI is exported under the first class of its
' group, and every Turma_ID is cut to 32 characters.
Imports InovarDal.DALENSINOBASICO
Imports InovarServices.DALDTOs
Imports System.Xml.Linq
Imports InovarMais.Core.Extensions.Data
Imports InovarServices.GLOBAL_
Imports InovarServices.EnsinoBasico
Imports InovarServices.EnsinoSecundario
Imports InovarServices.EducacaoFormacaoAdultos
Imports System.Math
Imports InovarMais.Core.Extensions
Imports InovarServices.ETL_DTO
Imports InovarDal.Enumeracoes
Imports InovarRecorrenteDAL

Partial Public Class OldExport

#Region "InscricaoTurma"

    ''' <summary>
    ''' This builds the Turma entries for one enrolment. The branches cover basic or secondary
    ''' without grades, professional, recurrent (one entry per class when nifIxrenix is set) and
    ''' the remaining graded case.
    ''' </summary>
    Public Function InscricaoTurma(ByVal TipoAval As String, ByVal IDTurma As Integer,
                                   ByVal IDMatricula As Integer,
                                   ByVal IDAluno As Integer,
                                   ByVal CodigoTurmaMisi As String,
                                   ByVal IDAno As Integer,
                                   ByVal DataMaxima As Date,
                                   ByVal ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
                                   ByVal ListaClassificacoesSecundario As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
                                   ByVal ProgramaProfissional As Boolean, ByVal ProgramaRecorrente As Boolean,
                                   ByVal ListaFaltasSecundario As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                                   ByVal ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                                   ByVal ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                                   ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)),
                                   ByVal acores As Boolean) As List(Of XElement)


        Dim ListaTurmas As New List(Of XElement)
        Dim DalGlobalExp As New ExportacaoMISIService
        Dim ServiceDadosfixosSec As New MISIService
        Dim PrincipalTurma As String

        Select Case TipoAval
            Case "P1"
            Case "P2"
            Case "P3"
        End Select

        ' PrincipalTurma is "true" only when the enrolment's main class as of DataMaxima is
        ' IDTurma. It is used only by the single-entry ungraded case and by the final graded
        ' branch. The other branches hard-code "true" or work out their own flag.
        PrincipalTurma = If(New MatriculaService().ListarPKTurmaPrincipalAlunoNEE(IDMatricula, DataMaxima) = IDTurma, "true", "false")

        ' Ungraded path: taken only when TipoAval is empty and the enrolment is neither
        ' professional nor recurrent, so no classifications are produced here. Any non-empty
        ' TipoAval falls to the Else branch, whatever it contains.
        If TipoAval = "" AndAlso (ProgramaProfissional = False And ProgramaRecorrente = False) Then
            Dim ConstrutorTurmasP As XElement = Nothing

            Select Case IDAno
                ' For these year values the method emits one Turma per class returned for the
                ' enrolment, each with its own code. The Principal flag comes from that row's
                ' Turma_Principal rather than from PrincipalTurma. If the service returns no
                ' classes, the result list stays empty.
                Case 14, 15, 16
                    For Each Disc In ServiceDadosfixosSec.DaListaTurmasDaMatricula(IDMatricula)
                        Dim PrincipalTurmaStr As String = "true"

                        Dim TurmaX As Turma

                        ' ListaTurmaAgrupadasMISI may be Nothing on this path. When the class is a
                        ' key, the first string in its group list is converted with CInt and used
                        ' as the class, so every member of a group exports the same code.
                        If ListaTurmaAgrupadasMISI IsNot Nothing AndAlso ListaTurmaAgrupadasMISI.ContainsKey(Disc.FK_Turma) Then
                            TurmaX = New Turma(CInt(ListaTurmaAgrupadasMISI(Disc.FK_Turma)(0)))
                        Else
                            TurmaX = New Turma(Disc.FK_Turma)
                        End If

                        ' The three False flags differ from the (True, False, False) pattern used
                        ' for professional classes and the (False, False, True) pattern used for
                        ' recurrent ones.
                        Dim Codigoturma As String = DalGlobalExp.ConstroiCodigoTurmaParaMISI(TurmaX.AnoLectivo, TurmaX.Pk_Turma, False, False, False)

                        If Disc.Turma_Principal = False Then
                            PrincipalTurmaStr = "false"
                        End If
                        ' Mid(…, 1, 32) keeps at most the first 32 characters: a 40-character code
                        ' becomes its first 32, and a 20-character code is unchanged.
                        ConstrutorTurmasP = <Turma Principal=<%= PrincipalTurmaStr %>>
                                                <Turma_ID><%= Mid(Codigoturma, 1, 32) %></Turma_ID>
                                                <Avaliacao></Avaliacao>
                                            </Turma>
                        ListaTurmas.Add(ConstrutorTurmasP)
                    Next
                ' Every other year value gives a single entry that uses the caller's
                ' CodigoTurmaMisi and the PrincipalTurma computed above.
                Case Else
                    ConstrutorTurmasP = <Turma Principal=<%= PrincipalTurma %>>
                                            <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                            <Avaliacao></Avaliacao>
                                        </Turma>

                    ListaTurmas.Add(ConstrutorTurmasP)
            End Select

        Else
            ' In the professional branch the entry is always marked principal. CodigoTurmaMisi is
            ' overwritten only when IDTurma belongs to a group.
            If ProgramaProfissional Then
                If ListaTurmaAgrupadasMISI.ContainsKey(IDTurma) Then
                    Dim TurmaP As New InovarProfissionalDAL.DAL.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurma)(0)))

                    CodigoTurmaMisi = DalGlobalExp.ConstroiCodigoTurmaParaMISI(TurmaP.AnoLectivo, TurmaP.Pk_Turma, True, False, False)
                End If
                ' The classifications use the professional absence lists. The final and exam lists
                ' stay Nothing unless TipoAval is "P3", and LINQ to XML skips Nothing content, so
                ' those lists then add nothing to Avaliacao.
                Dim ListaClassificacoesP = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, ListaFaltasProfissional)
                Dim ClassificacoesFN As List(Of XElement) = Nothing
                Dim ClassificacoesEX As List(Of XElement) = Nothing

                If TipoAval = "P3" Then
                    ClassificacoesFN = Classificacoes_FN(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasProfissional, acores)
                    ClassificacoesEX = Classificacoes_EX(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasProfissional, acores)
                End If
                ' Inside Avaliacao the order is always the regular classifications, then EX, then
                ' FN.
                Dim ConstrutorTurmasP = <Turma Principal="true">
                                            <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                            <Avaliacao>
                                                <%= ListaClassificacoesP %>
                                                <%= ClassificacoesEX %>
                                                <%= ClassificacoesFN %>
                                            </Avaliacao>
                                        </Turma>


                ListaTurmas.Add(ConstrutorTurmasP)

            ElseIf ProgramaRecorrente Then
                ' When nifIxrenix is set, the student's recurrent enrolments are exported
                ' together: one Turma per row of the query below, each graded through its own
                ' enrolment.
                If SharedVars.nifIxrenix Then
                    ' The query walks class, curricular offer, shift offer, enrolment line and
                    ' enrolment. It is limited to this student, to SharedVars.AnoExportar and to
                    ' enrolments with ExportarAlunoMISI non-zero, and DISTINCT makes each
                    ' (enrolment, year, class) row appear once.
                    Dim ListaTurmasRec = DAL.DB.Select("DISTINCT " & DAL.Matricula.Columns.Pk_Matricula,
                                  DAL.Turma.Columns.Fk_Ano,
                                  DAL.Turma.Columns.Pk_Turma) _
                                      .From(DAL.Turma.Schema) _
                                      .InnerJoin(DAL.OfertaCurricular.Fk_TurmaColumn, DAL.Turma.Pk_TurmaColumn) _
                                      .InnerJoin(DAL.OfertaTurno.Fk_OfertaCurricularColumn, DAL.OfertaCurricular.Pk_OfertaCurricularColumn) _
                                      .InnerJoin(DAL.LinhaMatricula.Fk_OfertaTurnoColumn, DAL.OfertaTurno.Pk_OfertaTurnoColumn) _
                                      .InnerJoin(DAL.Matricula.Pk_MatriculaColumn, DAL.LinhaMatricula.Fk_MatriculaColumn) _
                                      .Where(DAL.Matricula.Columns.Fk_Aluno).IsEqualTo(IDAluno) _
                                      .And(DAL.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar) _
                                      .And(DAL.Matricula.Columns.ExportarAlunoMISI).IsNotEqualTo(0) _
                                      .ExecuteDataSet.Tables(0)
                    ' The query must return at least one row, because Max over an empty year list
                    ' throws.
                    Dim ListaAno As List(Of Integer) = CType(ListaTurmasRec, DataTable).Distinct(Of Integer)(DAL.Turma.Columns.Fk_Ano)
                    Dim MaxAno = ListaAno.Select(Function(x) x).Max
                    ' MaxTurma is the class of the first row the filter returns for the highest
                    ' year. For example, rows (year 10, class 5), (year 11, class 8) and (year 11,
                    ' class 9) give MaxAno 11 and MaxTurma 8.
                    Dim MaxTurma = DataRows.Try(Of Integer)(ListaTurmasRec.Select(DAL.Turma.Columns.Fk_Ano & " = " & MaxAno).First, DAL.Turma.Columns.Pk_Turma, 0)

                    For Each LinTur As DataRow In ListaTurmasRec.Rows
                        Dim ConstrutorTurmasRec As XElement
                        Dim Matricula As Integer = DataRows.Try(Of Integer)(LinTur, DAL.Matricula.Columns.Pk_Matricula, 0)
                        Dim IDTurmaX As Integer = DataRows.Try(Of Integer)(LinTur, DAL.Turma.Columns.Pk_Turma, 0)

                        ' Grades are looked up by the row's own Matricula, not by the IDMatricula
                        ' parameter, so each class carries the grades of the enrolment it came
                        ' from.
                        Dim ResAval = Classificacoes(False, TipoAval, Matricula, ListaClassificacoes, ListaFaltasRecorrente)

                        Dim ClassificacoesFN As List(Of XElement) = Nothing
                        Dim ClassificacoesEX As List(Of XElement) = Nothing

                        ' A grouped class uses its group's first class and that class's year.
                        ' Otherwise the code is built from AnoExportar and the row's class, so the
                        ' CodigoTurmaMisi argument is replaced for every row.
                        If ListaTurmaAgrupadasMISI.ContainsKey(IDTurmaX) Then
                            Dim TurmaR As New DAL.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurmaX)(0)))

                            CodigoTurmaMisi = DalGlobalExp.ConstroiCodigoTurmaParaMISI(TurmaR.AnoLectivo, TurmaR.Pk_Turma, False, False, True)
                        Else
                            CodigoTurmaMisi = DalGlobalExp.ConstroiCodigoTurmaParaMISI(SharedVars.AnoExportar, IDTurmaX, False, False, True)
                        End If
                        If TipoAval = "P3" Then
                            ClassificacoesFN = Classificacoes_FN(False, True, 0, Matricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                            ClassificacoesEX = Classificacoes_EX(False, True, 0, Matricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                        End If
                        ' Only rows whose class equals MaxTurma are principal; in the example
                        ' above, class 8 is "true" and classes 5 and 9 are "false". Several rows
                        ' that share that class id would all be marked principal.
                        Dim PrincipalStr As String = If(IDTurmaX = MaxTurma, "true", "false")
                        ConstrutorTurmasRec = <Turma Principal=<%= PrincipalStr %>>
                                                  <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                                  <Avaliacao>
                                                      <%= ResAval %>
                                                      <%= ClassificacoesEX %>
                                                      <%= ClassificacoesFN %>
                                                  </Avaliacao>
                                              </Turma>

                        ListaTurmas.Add(ConstrutorTurmasRec)
                    Next
                Else

                    ' Without nifIxrenix, a recurrent enrolment gives a single principal entry for
                    ' IDMatricula. The code is replaced only when IDTurma is grouped.
                    Dim ListaClassificacoesR = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente)
                    Dim ClassificacoesFN As List(Of XElement) = Nothing
                    Dim ClassificacoesEX As List(Of XElement) = Nothing

                    If ListaTurmaAgrupadasMISI.ContainsKey(IDTurma) Then
                        Dim TurmaR As New DAL.Turma(CInt(ListaTurmaAgrupadasMISI(IDTurma)(0)))

                        CodigoTurmaMisi = DalGlobalExp.ConstroiCodigoTurmaParaMISI(TurmaR.AnoLectivo, TurmaR.Pk_Turma, False, False, True)
                    End If

                    If TipoAval = "P3" Then
                        ClassificacoesFN = Classificacoes_FN(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                        ClassificacoesEX = Classificacoes_EX(False, True, 0, IDMatricula, ListaClassificacoes, ListaFaltasRecorrente, acores)
                    End If

                    Dim ConstrutorTurmasRec = <Turma Principal="true">
                                                  <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                                  <Avaliacao>
                                                      <%= ListaClassificacoesR %>
                                                      <%= ClassificacoesEX %>
                                                      <%= ClassificacoesFN %>
                                                  </Avaliacao>
                                              </Turma>

                    ListaTurmas.Add(ConstrutorTurmasRec)
                End If
            Else
                ' Remaining graded case: neither programme flag is set, so empty absence
                ' dictionaries are passed. The FN and EX builders receive IDAno with the second
                ' flag False, whereas the professional and recurrent branches pass True and 0.
                Dim ListaClassificacoesS = Classificacoes(False, TipoAval, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)))

                Dim ClassificacoesFN As List(Of XElement) = Nothing
                Dim ClassificacoesEX As List(Of XElement) = Nothing

                If TipoAval = "P3" Then
                    ClassificacoesFN = Classificacoes_FN(False, False, IDAno, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores)
                    ClassificacoesEX = Classificacoes_EX(False, False, IDAno, IDMatricula, ListaClassificacoes, New Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores)
                End If

                Dim ConstrutorTurmasS = <Turma Principal=<%= PrincipalTurma %>>
                                            <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                            <Avaliacao>
                                                <%= ListaClassificacoesS %>
                                                <%= ClassificacoesEX %>
                                                <%= ClassificacoesFN %>
                                            </Avaliacao>
                                        </Turma>

                ListaTurmas.Add(ConstrutorTurmasS)
            End If
        End If

        Return ListaTurmas

    End Function

#End Region


#Region "InscricaoTurmaEFA"

    ''' <summary>
    ''' Builds the single Turma entry for an adult-education enrolment: one classification per
    ''' distinct discipline, wrapped in AvaliacaoDesc blocks by evaluation type.
    ''' </summary>
    Public Function InscricaoTurmaEFA(ByVal IDTurma As Integer, ByVal IDMatricula As Integer, ByVal DataMaxima As Date,
                                      ByVal TipoAval As String, ByVal CodigoTurmaMisi As String,
                                      ByVal ListaDisciplinas As List(Of DTODisciplinaProfessorTurmaMISI)) As List(Of XElement)

        Dim ServiceEFA As New EFAService
        Dim ListaTurmas As New List(Of XElement)
        Dim ListaAvaliacaoN As New List(Of XElement)
        Dim ListaAvaliacaoEX As New List(Of XElement)
        Dim ListaDisciplinasAvaliacao As New List(Of Integer)

        For Each Disc In ListaDisciplinas
            ' Disciplines are deduplicated by CodigoDisciplina_MISI and the first occurrence wins,
            ' so two rows for the same discipline with different teachers produce one
            ' classification.
            If ListaDisciplinasAvaliacao.Contains(Disc.CodigoDisciplina_MISI) = False Then
                ListaDisciplinasAvaliacao.Add(Disc.CodigoDisciplina_MISI)
                Dim ResClassAvalP2 = ""
                ' The grade is used only when the service returns exactly two items and the second
                ' is not blank. Item 0 is read as a date and item 1 as the grade.
                Dim EXAlunoAvaliacaoMISIDisciplina As List(Of String) = ServiceEFA.DaAvaliacaoAlunosDisciplinaMIS(CStr(Disc.CodigoDisciplina_MISI), IDMatricula, IDTurma)
                Dim ClassificacaoN As XElement
                Dim ClassificacaoEX As XElement

                If EXAlunoAvaliacaoMISIDisciplina.Count = 2 AndAlso CType(Trim(EXAlunoAvaliacaoMISIDisciplina(1)), String) <> "" Then
                    ResClassAvalP2 = EXAlunoAvaliacaoMISIDisciplina(1)

                    ' A grade dated after DataMaxima is blanked. If the first item is not a date,
                    ' or CDateMinha throws, the exception is swallowed and the grade is kept.
                    If IsDate(EXAlunoAvaliacaoMISIDisciplina(0)) Then
                        Try
                            If UtilService.CDateMinha(EXAlunoAvaliacaoMISIDisciplina(0)) > DataMaxima Then
                                ResClassAvalP2 = ""
                            End If

                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' A grade of "0" is exported as empty, and both absence counts are always 0.
                ClassificacaoN = <Classificacoes>
                                     <Disciplina><%= Disc.CodigoDisciplina_MISI %></Disciplina>
                                     <Classificacao><%= Mid(If(ResClassAvalP2 = "0", "", ResClassAvalP2), 1, 32) %></Classificacao>
                                     <FaltasJustificadas>0</FaltasJustificadas>
                                     <FaltasInjustificadas>0</FaltasInjustificadas>
                                 </Classificacoes>
                ListaAvaliacaoN.Add(ClassificacaoN)

                ' The exam entries mirror the disciplines one for one but always carry an empty
                ' classification.
                ClassificacaoEX = <Classificacoes>
                                      <Disciplina><%= Disc.CodigoDisciplina_MISI %></Disciplina>
                                      <Classificacao></Classificacao>
                                      <FaltasJustificadas>0</FaltasJustificadas>
                                      <FaltasInjustificadas>0</FaltasInjustificadas>
                                  </Classificacoes>
                ListaAvaliacaoEX.Add(ClassificacaoEX)
            End If
        Next
        Dim ConstrutorTurmas As New List(Of XElement)
        Dim ConstrutorTurmasN As XElement = Nothing
        Dim ConstrutorTurmasFN As XElement = Nothing
        Dim ConstrutorTurmasEX As XElement = Nothing

        ' When there are no disciplines or TipoAval is blank, Avaliacao stays empty. For P3, EX
        ' and then FN blocks follow the block for the requested type.
        If ListaDisciplinas.Count > 0 AndAlso TipoAval.Trim <> "" Then
            ConstrutorTurmasN = <AvaliacaoDesc>
                                    <TipoAval><%= TipoAval %></TipoAval>
                                    <%= ListaAvaliacaoN %>
                                </AvaliacaoDesc>

            ConstrutorTurmas.Add(ConstrutorTurmasN)

            If TipoAval = "P3" Then
                ConstrutorTurmasEX = <AvaliacaoDesc>
                                         <TipoAval>EX</TipoAval>
                                         <%= ListaAvaliacaoEX %>
                                     </AvaliacaoDesc>
                ConstrutorTurmas.Add(ConstrutorTurmasEX)

                ' The FN block reuses ListaAvaliacaoN. Those elements already have a parent in the
                ' first block, so LINQ to XML copies them into this one instead of moving them,
                ' and both blocks keep identical grades.
                ConstrutorTurmasFN = <AvaliacaoDesc>
                                         <TipoAval>FN</TipoAval>
                                         <%= ListaAvaliacaoN %>
                                     </AvaliacaoDesc>
                ConstrutorTurmas.Add(ConstrutorTurmasFN)
            End If
        End If

        ' The result always holds exactly one Turma, marked principal, whatever DataMaxima or the
        ' enrolment's main class may be.
        Dim ConstrutorTurmasM = <Turma Principal="true">
                                    <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                    <Avaliacao>
                                        <%= ConstrutorTurmas %>
                                    </Avaliacao>
                                </Turma>

        ListaTurmas.Add(ConstrutorTurmasM)
        Return ListaTurmas
    End Function

#End Region

End Class
