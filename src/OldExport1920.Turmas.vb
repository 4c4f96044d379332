' Turns class records into the Turma elements of an XML export, each holding one Professor element
' per discipline. DadosTurmas is the entry point: it walks the professional, recurrent and EFA
' class lists and hands each class's disciplines to Disc_Professor. Disc_Professor groups the
' disciplines into Professor elements, and RaizT wraps them in the class element. For professional
' and recurrent classes, grouped classes are folded into their lead class by
' JuntaDisciplinasDeTurmasAgrupadas before grouping. DaRegimeAlunoRecorrente stands apart and maps
' an enrolment's situation history to a regime code.
Imports ExportacaoMISI.GLOBAL_.F
Imports InovarDAL
Imports InovarMais.Core.Common
Imports InovarProfissionalDAL.DAL
Imports InovarRecorrenteDAL.DAL
Imports InovarServices.DALDTOs
Imports InovarServices.GLOBAL_
Imports SubSonic

Partial Public Class OldExport1920

#Region "Classe:Turma"

    ''' <summary>
    ''' Returns the Turma elements in a fixed order: professional classes first, then recurrent,
    ''' then EFA. Each grouping dictionary maps a grouped class's PK_Turma to a list of strings
    ''' whose first item is the PK of the class it merges into.
    ''' </summary>
    Public Function DadosTurmas(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal ListaTurmasProfissional As List(Of DTOTurmaMISI),
                                ByVal ListaTurmasRecorrente As List(Of DTOTurmaMISI),
                                ByVal ListaTurmasEFA As List(Of DTOTurmaMISI),
                                ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)),
                                ByVal ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)),
                                ByVal ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)


        Dim ListaTurmasXML As New List(Of XElement)

        If ListaTurmasProfissional.Count > 0 Then
            For Each DadosT As DTOTurmaMISI In ListaTurmasProfissional
                ' A class whose PK is a dictionary key is not exported on its own, because its
                ' disciplines are carried by its lead class. For example, with {42: ["17"]}, class
                ' 42 is skipped and class 17 takes in 42's disciplines.
                If Not ListaTurmaAgrupadasMISI_Prof.ContainsKey(DadosT.PK_Turma) Then
                    Dim Disciplinas As List(Of XElement) = Nothing
                    ' LDA refers to the same list object as the class's Lista_Disciplinas, so
                    ' merged disciplines are appended to that DTO's own list.
                    Dim LDA As List(Of DTODisciplinaProfessorTurmaMISI) = DadosT.Lista_Disciplinas

                    ' Every key whose first list item parses to this class's PK is merged in, so
                    ' one lead class can absorb several grouped classes.
                    For Each key As Integer In ListaTurmaAgrupadasMISI_Prof.Keys
                        If CInt(ListaTurmaAgrupadasMISI_Prof.Item(key)(0)) = DadosT.PK_Turma Then
                            LDA = JuntaDisciplinasDeTurmasAgrupadas(key, LDA, ListaTurmasProfissional)
                        End If
                    Next

                    Disciplinas = Disc_Professor(LDA)
                    ' NIF_DT is converted with CInt, so the director's NIF must be numeric and fit
                    ' in an Integer.
                    ListaTurmasXML.Add(RaizT(DadosT.CodigoEscola_MISI, DadosT.Codigo_Turma, CInt(DadosT.NIF_DT), Disciplinas))
                End If

            Next
        End If

        ' Follows the same skip-and-merge rules as the professional block, using the recurrent
        ' dictionary and list.
        If ListaTurmasRecorrente.Count > 0 Then
            For Each DadosT As DTOTurmaMISI In ListaTurmasRecorrente
                If Not ListaTurmaAgrupadasMISI_Rec.ContainsKey(DadosT.PK_Turma) Then
                    Dim Disciplinas As List(Of XElement) = Nothing
                    Dim LDA As List(Of DTODisciplinaProfessorTurmaMISI) = DadosT.Lista_Disciplinas

                    For Each key As Integer In ListaTurmaAgrupadasMISI_Rec.Keys
                        If CInt(ListaTurmaAgrupadasMISI_Rec.Item(key)(0)) = DadosT.PK_Turma Then
                            LDA = JuntaDisciplinasDeTurmasAgrupadas(key, LDA, ListaTurmasRecorrente)
                        End If
                    Next

                    Disciplinas = Disc_Professor(LDA)
                    ListaTurmasXML.Add(RaizT(DadosT.CodigoEscola_MISI, DadosT.Codigo_Turma, CInt(DadosT.NIF_DT), Disciplinas))
                End If
            Next
        End If

        ' EFA classes get no grouping step; their own disciplines are exported as they are.
        If ListaTurmasEFA.Count > 0 Then
            For Each DadosT As DTOTurmaMISI In ListaTurmasEFA
                Dim Disciplinas As List(Of XElement) = Disc_Professor(DadosT.Lista_Disciplinas)
                ListaTurmasXML.Add(RaizT(DadosT.CodigoEscola_MISI, DadosT.Codigo_Turma, CInt(DadosT.NIF_DT), Disciplinas))
            Next
        End If

        Return ListaTurmasXML

    End Function

    ''' <summary>
    ''' Builds the Turma element with school, class id and director NIF. The Professor elements are
    ''' then appended after those three children.
    ''' </summary>
    Private Function RaizT(ByVal CodigoEscola As String,
                           ByVal IDTurma As String,
                           ByVal NIFDirectorTurma As Integer,
                           ByVal Disciplinas As List(Of XElement)) As XElement

        Dim New_Turma As XElement
        New_Turma = <Turma>
                        <Escola><%= CodigoEscola %></Escola>
                        <ID_Turma><%= IDTurma %></ID_Turma>
                        <DT_ou_PT><%= NIFDirectorTurma %></DT_ou_PT>
                    </Turma>

        New_Turma.Add(Disciplinas)

        Return New_Turma


    End Function


    ''' <summary>
    ''' Relaciona as disciplinas de cada turma com os seus respetivos professores criando o elemento professore na solução XML
    ''' </summary>
    ''' <param name="Lista">Lista das disciplinas a exportar</param>
    ''' <returns>Lista dos elementos da camada do professor</returns>
    ''' <remarks>
    ''' logo apoós esta função ser chamada pelo coordenador da exportação deverá acrescentar-se a cada turma  
    ''' </remarks>
    Private Function Disc_Professor(ByVal Lista As List(Of DTODisciplinaProfessorTurmaMISI)) As List(Of XElement)

        Dim ListaCamadaProfessor As New List(Of XElement)
        Dim dtDisc As New DataTable
        Dim List_Disc_Processadas As New List(Of String)
        Dim U As New UtilService
        dtDisc.Columns.Add("PKDisciplina", GetType(Integer))
        dtDisc.Columns.Add("CodigoDisciplina", GetType(String))
        dtDisc.Columns.Add("Parametro", GetType(String))
        dtDisc.Columns.Add("NCProfessor", GetType(String))
        dtDisc.Columns.Add("Tempos", GetType(Double))
        dtDisc.Columns.Add("ProfessorExterno", GetType(Boolean))
        dtDisc.Columns.Add("Duracao", GetType(Integer))
        dtDisc.AcceptChanges()

        For Each dadosDisciplina As DTODisciplinaProfessorTurmaMISI In Lista
            ' In VB, comparing a String with Nothing is also true for "", so disciplines with an
            ' empty or missing MISI code are left out of the export.
            If Not dadosDisciplina.CodigoDisciplina_MISI = Nothing Then
                dtDisc.Rows.Add(dadosDisciplina.PK_Disciplina, dadosDisciplina.CodigoDisciplina_MISI, dadosDisciplina.Parametro_Disciplina, dadosDisciplina.NIF_Professor, dadosDisciplina.Numero_Tempos, dadosDisciplina.Professor_Externo, dadosDisciplina.duracaoTempo)
            End If
        Next

        dtDisc.AcceptChanges()

        For Each rw As DataRow In dtDisc.Rows

            ' Rows are grouped by discipline code plus PK. The first row of each group builds the
            ' whole Professor element, and the key recorded below makes later rows of that group
            ' skip.
            If Not List_Disc_Processadas.Contains(CStr(rw("CodigoDisciplina")) & "#" & CStr(rw("PKDisciplina"))) Then
                Dim GT As New List(Of XElement)

                Dim ProfExternoTemp As XElement
                ' Picks every row of the same discipline, one per teacher. Quotes in the code are
                ' doubled so the DataTable filter expression stays valid. For example, rows
                ' (X,5,A), (X,5,B) and (Y,6,C) yield two Professor elements, the first holding two
                ' ID_Professor children.
                For Each DadosProfessor As DataRow In dtDisc.Select("CodigoDisciplina = '" + CStr(rw("CodigoDisciplina")).Replace("'", "''") + "' AND PKDisciplina = " + CStr(rw("PKDisciplina")) + "")
                    ProfExternoTemp = Nothing
                    If CBool(DadosProfessor("ProfessorExterno")) Then
                        Dim prof As String = "true"
                        ' Tempos is stored as Double and converted with CInt, so fractional lesson
                        ' counts are rounded. The professor number goes through
                        ' UtilService.TryGetValue with 0 as the default argument. Only external
                        ' teachers carry the FormadorExterno attribute.
                        ProfExternoTemp = <ID_Professor NrTempos=<%= CInt(DadosProfessor("Tempos")) %> DuracaoTempos=<%= CInt(DadosProfessor("Duracao")) %> FormadorExterno=<%= prof %>><%= U.TryGetValue(Of Integer)(DadosProfessor("NCProfessor"), 0) %></ID_Professor>
                    Else
                        ProfExternoTemp = <ID_Professor NrTempos=<%= CInt(DadosProfessor("Tempos")) %> DuracaoTempos=<%= CInt(DadosProfessor("Duracao")) %>><%= U.TryGetValue(Of Integer)(DadosProfessor("NCProfessor"), 0) %></ID_Professor>
                    End If
                    GT.Add(ProfExternoTemp)
                Next

                Dim PR As XElement
                ' The Parametro attribute is written only when the parameter is not blank after
                ' trimming.
                If Trim(CStr(rw("Parametro"))) = "" Then
                    PR = <Professor>
                             <Disciplina><%= CStr(rw("CodigoDisciplina")) %></Disciplina>
                             <%= GT %>
                         </Professor>
                Else
                    PR = <Professor>
                             <Disciplina Parametro=<%= CStr(rw("Parametro")) %>><%= CStr(rw("CodigoDisciplina")) %></Disciplina>
                             <%= GT %>
                         </Professor>
                End If
                ListaCamadaProfessor.Add(PR)
            End If
            List_Disc_Processadas.Add(CStr(rw("CodigoDisciplina")) & "#" & CStr(rw("PKDisciplina")))
        Next

        Return ListaCamadaProfessor

    End Function

    ''' <summary>
    ''' Looks up the grouped class in LT and appends to LD each of its disciplines that LD lacks,
    ''' matching on both PK and MISI code. If the class is not found, LD comes back unchanged. LD is
    ''' changed in place and also returned.
    ''' </summary>
    Private Function JuntaDisciplinasDeTurmasAgrupadas(ByVal IDTurmaAgrupada As Integer, ByVal LD As List(Of DTODisciplinaProfessorTurmaMISI), ByVal LT As List(Of DTOTurmaMISI)) As List(Of DTODisciplinaProfessorTurmaMISI)
        Dim TurmaAgrupada As DTOTurmaMISI = LT.Find(Function(V As DTOTurmaMISI) V.PK_Turma = IDTurmaAgrupada)

        If TurmaAgrupada IsNot Nothing Then
            For Each d As DTODisciplinaProfessorTurmaMISI In TurmaAgrupada.Lista_Disciplinas
                Dim CheckDisc As DTODisciplinaProfessorTurmaMISI = LD.Find(Function(V As DTODisciplinaProfessorTurmaMISI) V.PK_Disciplina = d.PK_Disciplina And V.CodigoDisciplina_MISI = d.CodigoDisciplina_MISI)
                If CheckDisc Is Nothing Then
                    LD.Add(d)
                End If
            Next
        End If

        Return LD
    End Function

    ''' <summary>
    ''' Collects the distinct situation ids from the enrolment's line history and maps them to the
    ''' codes listed below. A history with neither 6 nor 7 reaches End Function without a Return and
    ''' yields the Integer default 0.
    ''' </summary>
    Private Function DaRegimeAlunoRecorrente(idMatricula As Integer) As Integer

        Dim ListaHistoricoLinhasMatricula = (From lm As InovarRecorrenteDAL.DAL.LinhaMatricula In New LinhaMatriculaCollection().Where(InovarRecorrenteDAL.DAL.LinhaMatricula.Columns.Fk_Matricula, idMatricula).Load()
                                             Select lm.Fk_SituacaoMatricula).Distinct()

        '1 = Cumprimento
        '2 = Abandono
        '3 = Cumprimento/Abandono

        If ListaHistoricoLinhasMatricula.Contains(6) And ListaHistoricoLinhasMatricula.Contains(7) Then
            ' Having both 6 and 7 in the history is checked first, so it takes precedence over
            ' either one alone.
            Return 3

        ElseIf ListaHistoricoLinhasMatricula.Contains(6) Then
            Return 1

        ElseIf ListaHistoricoLinhasMatricula.Contains(7) Then
            Return 2

        End If

    End Function


#End Region


End Class
