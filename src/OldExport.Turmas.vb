' Builds one Turma XML element per class for the export, taking classes from three lists:
' professional, recurrent and EFA. DadosTurmas walks each list, calls Disc_Professor to turn a
' class's disciplines into Professor elements, and wraps them with RaizT. For professional and
' recurrent classes, a grouping dictionary merges classes: a class whose PK is a key is not
' emitted, and its disciplines are added to the class whose PK is the first string in that key's
' list, through JuntaDisciplinasDeTurmasAgrupadas. EFA classes are emitted as they are, with no
' grouping.
Imports System.Xml.Linq
Imports InovarMais.Core
Imports InovarServices
Imports InovarServices.DALDTOs
Imports System.Security.Cryptography
Partial Public Class OldExport


    Public Function DadosTurmas(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal ListaTurmasProfissional As List(Of DTOTurmaMISI), _
                                ByVal ListaTurmasRecorrente As List(Of DTOTurmaMISI), _
                                ByVal ListaTurmasEFA As List(Of DTOTurmaMISI), _
                                ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), _
                                ByVal ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)), _
                                ByVal ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)

        Dim ListagemTurmas As List(Of XElement) = New List(Of XElement)

        If ListaTurmasProfissional.Count > 0 Then


            For Each ItemTurmaP As DTOTurmaMISI In ListaTurmasProfissional
                ' A class that appears as a dictionary key is skipped here, because its
                ' disciplines are emitted inside the class named first in its list.
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(ItemTurmaP.PK_Turma) = False Then
                    Dim Lista_Disc As List(Of XElement) = Nothing
                    Dim ListaDisciplinas As List(Of DTODisciplinaProfessorTurmaMISI) = ItemTurmaP.Lista_Disciplinas

                    ' Every key whose list starts with this class's PK contributes that keyed
                    ' class's disciplines. For example, entry {12: ["5"]} makes class 5 carry
                    ' class 12's disciplines, while class 12 is skipped. CInt throws on a
                    ' non-numeric first string, and Item(0) throws on an empty list.
                    For Each ID_Principal As Integer In ListaTurmaAgrupadasMISI_Prof.Keys
                        If CInt(ListaTurmaAgrupadasMISI_Prof(ID_Principal).Item(0)) = ItemTurmaP.PK_Turma Then
                            ' The merge adds to the same list object held by
                            ' ItemTurmaP.Lista_Disciplinas, so the class DTO itself is modified.
                            ListaDisciplinas = JuntaDisciplinasDeTurmasAgrupadas(ID_Principal, ListaDisciplinas, ListaTurmasProfissional)
                        End If

                    Next

                    Lista_Disc = Disc_Professor(ListaDisciplinas)
                    ListagemTurmas.Add(RaizT(ItemTurmaP.CodigoEscola_MISI, ItemTurmaP.Codigo_Turma, ItemTurmaP.NIF_DT, Lista_Disc))
                End If
            Next
        End If
        ' Same grouping as the professional block, with its own dictionary. The keyed class is
        ' looked up only in ListaTurmasRecorrente, so it must be in this list to contribute.
        If ListaTurmasRecorrente.Count > 0 Then

            For Each ItemTurmaR As DTOTurmaMISI In ListaTurmasRecorrente
                If ListaTurmaAgrupadasMISI_Rec.ContainsKey(ItemTurmaR.PK_Turma) = False Then
                    Dim Lista_Disc As List(Of XElement) = Nothing
                    Dim ListaDisciplinas As List(Of DTODisciplinaProfessorTurmaMISI) = ItemTurmaR.Lista_Disciplinas

                    For Each ID_Principal As Integer In ListaTurmaAgrupadasMISI_Rec.Keys
                        If CInt(ListaTurmaAgrupadasMISI_Rec(ID_Principal).Item(0)) = ItemTurmaR.PK_Turma Then
                            ListaDisciplinas = JuntaDisciplinasDeTurmasAgrupadas(ID_Principal, ListaDisciplinas, ListaTurmasRecorrente)
                        End If

                    Next
                    Lista_Disc = Disc_Professor(ListaDisciplinas)
                    ListagemTurmas.Add(RaizT(ItemTurmaR.CodigoEscola_MISI, ItemTurmaR.Codigo_Turma, ItemTurmaR.NIF_DT, Lista_Disc))
                End If
            Next
        End If
        ' EFA classes ignore every grouping dictionary and use their own disciplines directly.
        If ListaTurmasEFA.Count > 0 Then

            For Each ItemTurmaEFA As DTOTurmaMISI In ListaTurmasEFA
                Dim Lista_Disc As List(Of XElement) = Disc_Professor(ItemTurmaEFA.Lista_Disciplinas)
                ListagemTurmas.Add(RaizT(ItemTurmaEFA.CodigoEscola_MISI, ItemTurmaEFA.Codigo_Turma, ItemTurmaEFA.NIF_DT, Lista_Disc))
            Next
        End If

        Return ListagemTurmas
    End Function

    ''' <summary>
    ''' The discipline elements are placed as children after DT_ou_PT. An empty list yields a Turma
    ''' with only the three fixed children.
    ''' </summary>
    Private Function RaizT(ByVal CodigoEscola As String, ByVal IDTurma As String, ByVal NIFDirectorTurma As Integer, _
                           ByVal Disciplinas As List(Of XElement)) As XElement

        Dim element As XElement = <Turma>
                                      <Escola><%= CodigoEscola %></Escola>
                                      <ID_Turma><%= IDTurma %></ID_Turma>
                                      <DT_ou_PT><%= NIFDirectorTurma %></DT_ou_PT>
                                      <%= Disciplinas %>
                                  </Turma>

        Return element
    End Function


    Private Function Disc_Professor(ByVal Lista As List(Of DTODisciplinaProfessorTurmaMISI)) As List(Of XElement)
        Dim element As List(Of XElement) = New List(Of XElement)

        ' Staging rows in a DataTable lets all rows sharing a discipline code and PK be selected
        ' together with Select.
        Dim dt As New DataTable()
        Dim listaDisciplinas As New List(Of String)
        Dim UTIL As New InovarServices.GLOBAL_.UtilService()
        dt.Columns.Add("PKDisciplina", GetType(Integer))
        dt.Columns.Add("CodigoDisciplina", GetType(String))
        dt.Columns.Add("Parametro", GetType(String))
        dt.Columns.Add("NCProfessor", GetType(String))
        dt.Columns.Add("Tempos", GetType(Double))
        dt.Columns.Add("ProfessorExterno", GetType(Boolean))
        dt.Columns.Add("Duracao", GetType(Integer))
        dt.AcceptChanges()

        For Each itemDisc_P As DTODisciplinaProfessorTurmaMISI In Lista
            ' Disciplines without a MISI code (0) are left out of the export entirely.
            If itemDisc_P.CodigoDisciplina_MISI <> 0 Then
                dt.Rows.Add(itemDisc_P.PK_Disciplina, itemDisc_P.CodigoDisciplina_MISI, itemDisc_P.Parametro_Disciplina, itemDisc_P.NIF_Professor, itemDisc_P.Numero_Tempos, itemDisc_P.Professor_Externo, itemDisc_P.duracaoTempo)
            End If

        Next
        dt.AcceptChanges()


        For Each row As DataRow In dt.Rows
            ' Keys of the form "code#pk" mark pairs already emitted, so each pair gives one
            ' Professor element, in first-occurrence order. For example, rows (101, pk 7, teacher
            ' A) and (101, pk 7, teacher B) give one Professor with two ID_Professor children.
            If Not listaDisciplinas.Contains(row("CodigoDisciplina") & "#" & row("PKDisciplina")) Then
                Dim elementoProfessor As XElement
                Dim listaProfessor As New List(Of XElement)
                ' Single quotes in the code are doubled so the value stays a valid string literal
                ' in the filter expression.
                For Each rowDisciplina As DataRow In dt.Select("CodigoDisciplina = '" & CStr(row("CodigoDisciplina")).Replace("'", "''") & "' AND PKDisciplina = " & row("PKDisciplina") & "")
                    Dim valor As XElement = Nothing
                    ' Only external teachers get the FormadorExterno attribute; internal ones omit
                    ' it rather than writing false.
                    If CBool(rowDisciplina("ProfessorExterno")) Then
                        Dim ext = "true"

                        ' CInt rounds the Double in Tempos to the nearest integer, with halves
                        ' going to the even value, so 2.5 becomes 2.
                        valor = <ID_Professor NrTempos=<%= CInt(rowDisciplina("Tempos")) %> DuracaoTempos=<%= CInt(rowDisciplina("Duracao")) %> FormadorExterno=<%= ext %>><%= UTIL.TryGetValue(Of Integer)(rowDisciplina("NCProfessor"), 0) %></ID_Professor>



                    Else

                        valor = <ID_Professor NrTempos=<%= CInt(rowDisciplina("Tempos")) %> DuracaoTempos=<%= CInt(rowDisciplina("Duracao")) %>><%= UTIL.TryGetValue(Of Integer)(rowDisciplina("NCProfessor"), 0) %></ID_Professor>


                    End If
                    listaProfessor.Add(valor)
                Next
                ' Parametro is read from the first row of the group. The attribute is written only
                ' when that value is neither DBNull nor blank.
                If IsDBNull(row("Parametro")) OrElse Trim(row("Parametro")) = "" Then
                    elementoProfessor = <Professor>
                                            <Disciplina><%= CStr(row("CodigoDisciplina")) %></Disciplina>
                                            <%= listaProfessor %>
                                        </Professor>
                Else
                    elementoProfessor = <Professor>
                                            <Disciplina Parametro=<%= CStr(row("Parametro")) %>><%= CStr(row("CodigoDisciplina")) %></Disciplina>
                                            <%= listaProfessor %>
                                        </Professor>
                End If
                element.Add(elementoProfessor)
            End If
            ' The key is added even when it is already present. Repeats are harmless because the
            ' list is only checked with Contains.
            listaDisciplinas.Add(row("CodigoDisciplina") & "#" & row("PKDisciplina"))
        Next

        Return element
    End Function


    Private Function JuntaDisciplinasDeTurmasAgrupadas(ByVal IDTurmaAgrupada As Integer, ByVal LD As List(Of DTODisciplinaProfessorTurmaMISI), ByVal LT As List(Of DTOTurmaMISI)) As List(Of DTODisciplinaProfessorTurmaMISI)

        ' If the keyed class is not in LT, LD is returned unchanged.
        Dim TurmaAgrupada As DTOTurmaMISI = LT.Find(Function(V) V.PK_Turma = IDTurmaAgrupada)
        If TurmaAgrupada IsNot Nothing Then
            For Each itmDisc As DTODisciplinaProfessorTurmaMISI In TurmaAgrupada.Lista_Disciplinas
                ' A discipline counts as already present only when both its PK and its MISI code
                ' match, so the same PK with a different code is still added.
                Dim x = LD.Find(Function(V) V.PK_Disciplina = itmDisc.PK_Disciplina And V.CodigoDisciplina_MISI = itmDisc.CodigoDisciplina_MISI)
                If x Is Nothing Then
                    LD.Add(itmDisc)
                End If
            Next

        End If


        Return LD
    End Function

    ''' <summary>
    ''' Loads the matrícula's lines and maps their distinct situation values: both 6 and 7 give 3,
    ''' only 6 gives 1, only 7 gives 2. Otherwise no Return runs, so the Integer function yields 0.
    ''' </summary>
    Private Function DaRegimeAlunoRecorrente(ByVal idMatricula As Integer) As Integer

        Dim lista = (New InovarRecorrenteDAL.DAL.LinhaMatriculaCollection).Where(InovarRecorrenteDAL.DAL.LinhaMatricula.Columns.Fk_Matricula, idMatricula).Load()

        Dim listaDistinc = (From x In lista Select x.Fk_SituacaoMatricula).Distinct

        If (listaDistinc.Contains(6) And listaDistinc.Contains(7)) Then
            Return 3
        ElseIf listaDistinc.Contains(6) Then
            Return 1
        ElseIf listaDistinc.Contains(7) Then
            Return 2
        End If

    End Function

End Class
