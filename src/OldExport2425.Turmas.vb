' Builds the XML fragments for a MISI export: per-student elements that join identification,
' enrolment and other-information parts, and per-class elements that list each discipline with its
' teachers. DadosAlunos_0M walks the profissional, recorrente and Dec-Lei 357 student lists in
' that order. For each student it calls Identificacao_0M, a Matricula builder and
' OutraInformacao_0M, then wraps the three parts with Raiz_0M. DadosTurmas skips classes that are
' grouped into another class, folds their disciplines into the host class through
' JuntaDisciplinasDeTurmasAgrupadas, and passes the merged list to Disc_Professor, whose output
' RaizT wraps. DaRegimeAlunoRecorrente separately reduces the situations on a recorrente
' enrolment's lines to a single code.
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Linq
Imports InovarDal.BaseDados
Imports System.Linq
Imports InovarServices.UtilXml
Imports InovarServices.UtilObj
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports InovarServices.DALDTOs
Imports InovarServices.IntsDados
Imports InovarServices.DALDTOs.MISI_DTOs
Imports InovarServices.DALDTOs.RecorrenteEnums
Imports InovarServices.UtilObjects
Imports InovarServices.DALDTOs.ParametrosDoSistemaEnum
Imports InovarServices.EnumEstadosMatricula
Imports InovarServices.DALDTOs.Enumeracoes
Partial Public Class OldExport2425

    'Ficheiro MISI

    'Objecto em XML com a OutraInformacao
    Public Function OutraInformacao_0M(ByVal SubsidioEntidade As Integer,
                                      ByVal SubsidioNumero As String,
                                      ByVal EscalaoEIniciativas As Integer,
                                      ByVal EscalaoAbono As Integer,
                                      ByVal TemComputador As Boolean,
                                      ByVal TemInternet As Boolean,
                                      ByVal nif As Integer,
                                      ByVal sns As String
                                      ) As XElement

        ' The four optional elements start as Nothing, and an embedded expression that evaluates
        ' to Nothing adds no child, so any that stay Nothing are simply absent from the
        ' OutraInformacao element built below.
        Dim xeSubsidio As XElement = Nothing
        Dim xeNCGGA As XElement = Nothing
        Dim xeEscalaoAbono As XElement = Nothing
        Dim xeNIFAluno As XElement = Nothing

        ' Only entity 2 produces a NISS element and only entity 3 an NCGA element, each from
        ' SubsidioNumero passed through UtilXml.ColocaZerosAEsquerda with width 11. Any other
        ' entity code leaves both absent, so at most one of the two ever appears.
        Select Case SubsidioEntidade
            Case 2 'Segurança Social
                xeSubsidio = New XElement("NISS")
                xeSubsidio.Add(UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11))
            Case 3 'CGA
                xeNCGGA = New XElement("NCGA")
                xeNCGGA.Add(UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11))
        End Select

        ' For an Integer, Nothing is 0, so this tests EscalaoAbono <> 0: a zero escalão emits no
        ' EscalaoAbonoFamilia element, while any other value, negative included, is written as it
        ' is.
        If Not EscalaoAbono = Nothing Then
            xeEscalaoAbono = New XElement("EscalaoAbonoFamilia")
            xeEscalaoAbono.Add(EscalaoAbono)
        End If

        ' Accepts only nine-digit values, 100000000 through 999999999; for example 123456789 is
        ' written, while 12345678, 0 or any negative number leaves the NIF element out.
        If nif > 99999999 AndAlso nif <= 999999999 Then
            xeNIFAluno = New XElement("NIF")
            xeNIFAluno.Add(nif)
        End If

        ' Children appear in the fixed order NISS or NCGA, EscalaoAbonoFamilia, NIF, numSNS, and
        ' numSNS is emitted whatever sns holds.
        Dim xe As XElement = <OutraInformacao>
                                 <%= xeSubsidio %>
                                 <%= xeNCGGA %>
                                 <%= xeEscalaoAbono %>
                                 <%= xeNIFAluno %>
                                 <numSNS><%= sns %></numSNS>
                             </OutraInformacao>
        Return xe
    End Function

    'Objecto em XML com a OutraInformacao
    Public Function OutraInformacaoEFA(ByVal SubsidioEntidade As Integer,
                                      ByVal SubsidioNumero As String,
                                      ByVal TemComputador As Boolean,
                                      ByVal TemInternet As Boolean,
                                      ByVal nif As Integer,
                                      ByVal sns As String,
                                      ByVal numUnicoAluno As String
                                      ) As XElement

        ' Same optional-element approach as OutraInformacao_0M, with NumUnicoAluno taking the
        ' place of the abono escalão.
        Dim xeSubsidio As XElement = Nothing
        Dim xeNCGGA As XElement = Nothing
        Dim xeNumUnicoAluno As XElement = Nothing
        Dim xeNIFAluno As XElement = Nothing

        ' Same subsidy rule as in OutraInformacao_0M: 2 gives NISS, 3 gives NCGA, and anything
        ' else gives neither.
        Select Case SubsidioEntidade
            Case 2 'Segurança Social
                xeSubsidio = New XElement("NISS")
                xeSubsidio.Add(UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11))
            Case 3 'CGA
                xeNCGGA = New XElement("NCGA")
                xeNCGGA.Add(UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11))
        End Select

        ' A null or empty number gives no NumUnicoAluno element; otherwise tab characters are
        ' removed first and then leading and trailing spaces trimmed, so a tab, a space, 123 and a
        ' space become 123, and a value made only of tabs and spaces still produces the element,
        ' empty.
        If Not String.IsNullOrEmpty(numUnicoAluno) Then
            xeNumUnicoAluno = New XElement("NumUnicoAluno")
            xeNumUnicoAluno.Add(Trim(RTrim(LTrim(Replace(numUnicoAluno, vbTab, "")))))
        End If

        ' Same nine-digit NIF range as in OutraInformacao_0M.
        If nif > 99999999 AndAlso nif <= 999999999 Then
            xeNIFAluno = New XElement("NIF")
            xeNIFAluno.Add(nif)
        End If

        ' Unlike OutraInformacao_0M, Computador and Internet are always written first, from the
        ' booleans through UtilXml.ConvertBooleanParaTexto, and NumUnicoAluno, when present, comes
        ' last after numSNS.
        Dim xe As XElement = <OutraInformacao>
                                 <Computador><%= UtilXml.ConvertBooleanParaTexto(TemComputador) %></Computador>
                                 <Internet><%= UtilXml.ConvertBooleanParaTexto(TemInternet) %></Internet>
                                 <%= xeSubsidio %>
                                 <%= xeNCGGA %>
                                 <%= xeNIFAluno %>
                                 <numSNS><%= sns %></numSNS>
                                 <%= xeNumUnicoAluno %>
                             </OutraInformacao>
        Return xe
    End Function

    ''' <summary>
    ''' Lista dados: identificação + matricula + outrainformação
    ''' </summary>
    ''' <param name="IDEscola"></param>
    ''' <param name="AnoLectivo"></param>
    ''' <param name="DataInicio"></param>
    ''' <param name="DataFim"></param>
    ''' <param name="DataMaxima"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DadosAlunos_0M(ByVal IDEscola As Integer, _
                                   ByVal AnoLectivo As Integer, _
                                   ByVal DataInicio As DateTime, _
                                   ByVal DataFim As DateTime, _
                                   ByVal DataMaxima As String, _
                                   ByVal ListaAlunosProfissional As List(Of DALDTOs.DTODadosAlunoMISI), _
                                   ByVal ListaAlunosRecorrente As List(Of DALDTOs.DTODadosAlunoMISI), _
                                   ByVal ListaAlunosDecLei357 As List(Of DALDTOs.DTODadosAlunoMISI) _
                                   ) As List(Of XElement)

        ' Collects one root element per student in the order profissional, then recorrente, then
        ' Dec-Lei 357; a student present in more than one list appears once per list.
        Dim lLAluno As New List(Of XElement)


        'Ler dados para os Alunos de profissional	
        If Not ListaAlunosProfissional Is Nothing Then
            ' Each iteration builds the identification, enrolment and other-information parts
            ' independently and joins them with Raiz_0M under ID_MatriculaMISI. An empty
            ' Data_Nascimento is replaced by the current date and time, and IIf evaluates both
            ' branches before choosing, so Date.Now is read for every student.
            For Each Aluno As DTODadosAlunoMISI In ListaAlunosProfissional
                '1ª linha identificação
                Dim xeIdentificacao As XElement = Identificacao_0M(Aluno.Nome_Aluno, _
                                                            Aluno.Tipo_Identificacao, _
                                                            Aluno.Numero_Identificacao, _
                                                            IIf(Aluno.Data_Nascimento = "", Date.Now(), Aluno.Data_Nascimento), _
                                                            Aluno.Sexo_Aluno)

                '2ª matricula
                Dim xeMatricula As XElement = Matricula_0M(True, _
                                                           False, _
                                                           False, _
                                                           Aluno.FK_AnoTurma, _
                                                           Aluno.FK_AnoTurma, _
                                                           Aluno.PK_Matricula, _
                                                           Aluno.PK_Turma, _
                                                           Aluno.PK_Aluno, _
                                                           AnoLectivo, _
                                                           DataMaxima, _
                                                           Aluno.Cod_CursoME, _
                                                           Aluno.Aluno_PIEF)

                '3ª outra informação
                Dim xeOutraInformacao As XElement = OutraInformacao_0M(Aluno.Subsidio_SSCGA, _
                                                                       Aluno.Numero_SSCGA, _
                                                                       Aluno.Escalao_EIniciativas, _
                                                                       Aluno.Escalao_AbonoFamilia, _
                                                                       Aluno.Tem_Computador, _
                                                                       Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno)

                'juntar as 3 linhas no 1 elemento
                lLAluno.Add(Raiz_0M(Aluno.ID_MatriculaMISI, _
                                    xeIdentificacao, _
                                    xeMatricula, _
                                    xeOutraInformacao))
            Next

        End If


        'Ler dados para os Alunos Recorrentes	
        If Not ListaAlunosRecorrente Is Nothing Then
            ' Same three-part build as the profissional loop; only the flags given to Matricula_0M
            ' differ, here False, False, True instead of True, False, False, with FK_AnoTurma
            ' again passed for both year arguments.
            For Each Aluno As DTODadosAlunoMISI In ListaAlunosRecorrente
                '1ª linha identificação
                Dim xeIdentificacao As XElement = Identificacao_0M(Aluno.Nome_Aluno, _
                                                            Aluno.Tipo_Identificacao, _
                                                            Aluno.Numero_Identificacao, _
                                                            IIf(Aluno.Data_Nascimento = "", Date.Now(), Aluno.Data_Nascimento), _
                                                            Aluno.Sexo_Aluno)

                '2ª matricula
                Dim xeMatricula As XElement = Matricula_0M(False, _
                                                           False, _
                                                           True, _
                                                           Aluno.FK_AnoTurma, _
                                                           Aluno.FK_AnoTurma, _
                                                           Aluno.PK_Matricula, _
                                                           Aluno.PK_Turma, _
                                                           Aluno.PK_Aluno, _
                                                           AnoLectivo, _
                                                           DataMaxima, _
                                                           Aluno.Cod_CursoME, _
                                                           Aluno.Aluno_PIEF)

                '3ª outra informação
                Dim xeOutraInformacao As XElement = OutraInformacao_0M(Aluno.Subsidio_SSCGA, _
                                                                       Aluno.Numero_SSCGA, _
                                                                       Aluno.Escalao_EIniciativas, _
                                                                       Aluno.Escalao_AbonoFamilia, _
                                                                       Aluno.Tem_Computador, _
                                                                       Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno)

                'juntar as 3 linhas no 1 elemento
                lLAluno.Add(Raiz_0M(Aluno.ID_MatriculaMISI, _
                                    xeIdentificacao, _
                                    xeMatricula, _
                                    xeOutraInformacao))
            Next
        End If

        'ler dados para os Alunos Dec-Lei357
        For Each Aluno As DTODadosAlunoMISI In ListaAlunosDecLei357
            '1ª linha identificação
            Dim DataMaximaDecLei357 As String = "20-08-" & AnoLectivo
            ' ListaAlunosDecLei357 is iterated without a Nothing check, so callers must pass a
            ' list, empty when there are no such students. The DataMaxima parameter is not used
            ' for these students: the date is built from the year, so AnoLectivo 2024 gives
            ' "20-08-2024", and the enrolment part comes from Matricula_0M_DecLei357 using only
            ' the enrolment and class keys.
            Dim xeIdentificacao As XElement = Identificacao_0M(Aluno.Nome_Aluno, _
                                                        Aluno.Tipo_Identificacao, _
                                                        Aluno.Numero_Identificacao, _
                                                        IIf(Aluno.Data_Nascimento = "", Date.Now(), Aluno.Data_Nascimento), _
                                                        Aluno.Sexo_Aluno)

            '2ª matricula
            Dim xeMatricula As XElement = Matricula_0M_DecLei357(Aluno.PK_Matricula, _
                                                       Aluno.PK_Turma, _
                                                       DataMaximaDecLei357)

            '3ª outra informação
            Dim xeOutraInformacao As XElement = OutraInformacao_0M(Aluno.Subsidio_SSCGA, _
                                                                   Aluno.Numero_SSCGA, _
                                                                   Aluno.Escalao_EIniciativas, _
                                                                   Aluno.Escalao_AbonoFamilia, _
                                                                   Aluno.Tem_Computador, _
                                                                   Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno)

            'juntar as 3 linhas no 1 elemento
            lLAluno.Add(Raiz_0M(Aluno.ID_MatriculaMISI, _
                                xeIdentificacao, _
                                xeMatricula, _
                                xeOutraInformacao))
        Next

        Return lLAluno
    End Function


    ''' <summary>
    ''' Both class lists are read with Count, so they must not be Nothing. In the grouping
    ''' dictionaries a key is the PK_Turma of a class grouped into another, and the first string of
    ''' its value is the host's PK_Turma; an entry 12 with value {"7"} means class 12 emits nothing
    ''' of its own and class 7 also lists class 12's disciplines.
    ''' </summary>
    Public Function DadosTurmas(ByVal IDEscola As Integer, _
                                ByVal AnoLectivo As Integer, _
                                ByVal ListaTurmasProfissional As List(Of DALDTOs.DTOTurmaMISI), _
                                ByVal ListaTurmasRecorrente As List(Of DALDTOs.DTOTurmaMISI), _
                                ByVal ListaTurmaAgrupadasMISI As Generic.Dictionary(Of Integer, List(Of String)), _
                                ByVal ListaTurmaAgrupadasMISI_Prof As Generic.Dictionary(Of Integer, List(Of String)), _
                                ByVal ListaTurmaAgrupadasMISI_Rec As Generic.Dictionary(Of Integer, List(Of String)) _
                                ) As List(Of XElement)

        'Código turma
        'Pontos 2.1.1 e 2.2.1

        Dim lTurma As New List(Of XElement)
        ' LXEDisc is shared by both loops and reassigned for every class, so one class's
        ' discipline elements never carry into the next.
        Dim LXEDisc As List(Of XElement)

        If ListaTurmasProfissional.Count > 0 Then
            For Each _Turma As DTOTurmaMISI In ListaTurmasProfissional

                ' A grouped class is skipped entirely; its disciplines reach the output only
                ' through its host class, via the merge below.
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(_Turma.PK_Turma) Then
                    Continue For
                End If

                LXEDisc = Nothing

                ' This is the class's own Lista_Disciplinas object, not a copy, so disciplines
                ' merged in by JuntaDisciplinasDeTurmasAgrupadas are added to that DTO's list
                ' itself.
                Dim _lDTODiscProfMISI As List(Of DTODisciplinaProfessorTurmaMISI) = _Turma.Lista_Disciplinas

                'Juntar disciplinas de todas as turmas agrupadas MISI
                For Each KeyIDTurmaMISI_Prof As Integer In ListaTurmaAgrupadasMISI_Prof.Keys
                    ' Every key whose first value converts to this class's PK_Turma contributes,
                    ' so several grouped classes can merge into one host. Each value list needs at
                    ' least one entry that CInt can convert, and grouped classes are looked up
                    ' only in ListaTurmasProfissional, so one missing from that list adds nothing.
                    If CInt(ListaTurmaAgrupadasMISI_Prof.Item(KeyIDTurmaMISI_Prof)(0)) = _Turma.PK_Turma Then
                        _lDTODiscProfMISI = JuntaDisciplinasDeTurmasAgrupadas(KeyIDTurmaMISI_Prof, _lDTODiscProfMISI, ListaTurmasProfissional)
                    End If
                Next

                LXEDisc = Disc_Professor(_lDTODiscProfMISI)

                ' NIF_DT goes through CInt, so a value it cannot convert throws and ends the whole
                ' call instead of skipping this class.
                lTurma.Add(RaizT(_Turma.CodigoEscola_MISI, _Turma.Codigo_Turma, CInt(_Turma.NIF_DT), LXEDisc))

            Next
        End If

        If ListaTurmasRecorrente.Count > 0 Then
            For Each _Turma As DTOTurmaMISI In ListaTurmasRecorrente

                ' Same grouping rule as for profissional classes, using the recorrente dictionary.
                If ListaTurmaAgrupadasMISI_Rec.ContainsKey(_Turma.PK_Turma) Then
                    Continue For
                End If

                LXEDisc = Nothing

                Dim _lDTODiscProfMISI As List(Of DTODisciplinaProfessorTurmaMISI) = _Turma.Lista_Disciplinas

                'Juntar disciplinas de todas as turmas agrupadas MISI
                For Each KeyIDTurmaMISI_Rec As Integer In ListaTurmaAgrupadasMISI_Rec.Keys
                    ' Grouped classes are looked up only in ListaTurmasRecorrente, so a recorrente
                    ' host can only absorb disciplines from recorrente classes.
                    If CInt(ListaTurmaAgrupadasMISI_Rec.Item(KeyIDTurmaMISI_Rec)(0)) = _Turma.PK_Turma Then
                        _lDTODiscProfMISI = JuntaDisciplinasDeTurmasAgrupadas(KeyIDTurmaMISI_Rec, _lDTODiscProfMISI, ListaTurmasRecorrente)
                    End If
                Next

                LXEDisc = Disc_Professor(_lDTODiscProfMISI)

                lTurma.Add(RaizT(_Turma.CodigoEscola_MISI, _Turma.Codigo_Turma, CInt(_Turma.NIF_DT), LXEDisc))

            Next
        End If

        Return lTurma
    End Function

    Private Function RaizT(ByVal CodigoEscola As String, _
                           ByVal IDTurma As String, _
                           ByVal NIFDirectorTurma As Integer, _
                           ByVal Disciplinas As List(Of XElement)) As XElement

        ' Discipline elements follow the school, class code and DT_ou_PT children in list order;
        ' an empty list gives a Turma with just those three children.
        Dim Objxe As XElement = <Turma>
                                    <Escola><%= CodigoEscola %></Escola>
                                    <ID_Turma><%= IDTurma %></ID_Turma>
                                    <DT_ou_PT><%= NIFDirectorTurma %></DT_ou_PT>
                                    <%= Disciplinas %>
                                </Turma>

        Return Objxe

    End Function

    ''' <summary>
    ''' Groups the entries by the pair of MISI discipline code and discipline key, emitting one
    ''' Professor element per pair in first-seen order with one ID_Professor child per entry. Rows
    ''' (A, 5, teacher 1), (B, 6, teacher 3), (A, 5, teacher 2) give a Professor for A/5 with
    ''' teachers 1 and 2, then one for B/6 with teacher 3.
    ''' </summary>
    Private Function Disc_Professor(ByVal Lista As List(Of DTODisciplinaProfessorTurmaMISI)) As List(Of XElement)

        'Pontos 2.1.2 e 2.2.2
        Dim LRet As New List(Of XElement)
        ' The DataTable is only a staging area, so that DataTable.Select can fetch all rows
        ' sharing one pair; nothing in it is written back to the DTOs.
        Dim DT As New DataTable
        Dim LDO As New List(Of String)

        Dim TR As New InovarServices.GLOBAL_.UtilService

        DT.Columns.Add("PKDisciplina", GetType(Integer))
        DT.Columns.Add("CodigoDisciplina", GetType(String))
        DT.Columns.Add("Parametro", GetType(String))
        DT.Columns.Add("NCProfessor", GetType(String))
        DT.Columns.Add("Tempos", GetType(Double))
        DT.Columns.Add("ProfessorExterno", GetType(Boolean))
        DT.Columns.Add("Duracao", GetType(Integer))

        DT.AcceptChanges()

        For Each DiscProf As DTODisciplinaProfessorTurmaMISI In Lista
            ' Entries whose CodigoDisciplina_MISI equals Nothing, the default of its type, are
            ' never added and so produce no element.
            If DiscProf.CodigoDisciplina_MISI <> Nothing Then
                DT.Rows.Add(DiscProf.PK_Disciplina, DiscProf.CodigoDisciplina_MISI, DiscProf.Parametro_Disciplina, DiscProf.NIF_Professor, DiscProf.Numero_Tempos, DiscProf.Professor_Externo, DiscProf.duracaoTempo)

            End If
        Next

        DT.AcceptChanges()

        For Each DR As DataRow In DT.Rows

            ' LDO records every pair already visited, so only the first row of each pair builds a
            ' Professor element and later rows of the same pair fall through.
            If Not LDO.Contains(CStr(DR("CodigoDisciplina")) & "#" & CStr(DR("PKDisciplina"))) Then
                ' Single quotes in the code are doubled so the filter expression stays valid; the
                ' discipline key is numeric and needs no quoting. The rows returned include DR
                ' itself, in table order.
                Dim DRs() As DataRow = DT.Select("CodigoDisciplina = '" & CStr(DR("CodigoDisciplina")).Replace("'", "''") & "' AND PKDisciplina = " & CStr(DR("PKDisciplina")))
                Dim LXE As New List(Of XElement)
                Dim NovoElem As XElement

                For Each DRP As DataRow In DRs

                    ' CInt on the Double Tempos rounds half to even, so 2.5 periods give NrTempos
                    ' 2 and 3.5 give 4; the teacher number passes through UtilService.TryGetValue
                    ' with 0 as the default argument.
                    NovoElem = Nothing

                    Dim TestExt As String

                    ' Only external teachers get FormadorExterno set to true; for internal ones
                    ' the attribute is left out rather than set to false.
                    If DRP("ProfessorExterno") Then
                        TestExt = "true"
                        '<ID_Professor NrTempos="3">14315</ID_Professor>
                        NovoElem = <ID_Professor NrTempos=<%= CInt(DRP("Tempos")) %> DuracaoTempos=<%= CInt(DRP("Duracao")) %> FormadorExterno=<%= TestExt %>><%= TR.TryGetValue(Of Integer)(DRP("NCProfessor"), 0) %></ID_Professor>
                    Else
                        '<ID_Professor NrTempos="3">14315</ID_Professor>
                        NovoElem = <ID_Professor NrTempos=<%= CInt(DRP("Tempos")) %> DuracaoTempos=<%= CInt(DRP("Duracao")) %>><%= TR.TryGetValue(Of Integer)(DRP("NCProfessor"), 0) %></ID_Professor>
                    End If

                    LXE.Add(NovoElem)
                Next

                ' Parametro and the discipline code come from the first row of the pair, DR, so a
                ' different Parametro on later rows of the same pair is ignored; a blank or
                ' whitespace-only value omits the attribute.
                If Trim(DR("Parametro")) = "" Then
                    LRet.Add(<Professor>
                                 <Disciplina><%= CStr(DR("CodigoDisciplina")) %></Disciplina>
                                 <%= LXE %>
                             </Professor>)
                Else
                    LRet.Add(<Professor>
                                 <Disciplina Parametro=<%= CStr(DR("Parametro")) %>><%= CStr(DR("CodigoDisciplina")) %></Disciplina>
                                 <%= LXE %>
                             </Professor>)
                End If

            End If
            ' Runs for every row, even when the pair was already recorded, so LDO can hold the
            ' same key several times; the Contains test only needs one copy.
            LDO.Add(CStr(DR("CodigoDisciplina")) & "#" & CStr(DR("PKDisciplina")))
        Next
        Return LRet
    End Function

    Private Function JuntaDisciplinasDeTurmasAgrupadas(ByVal IDTurmaAgrupada As Integer, ByVal LD As List(Of DTODisciplinaProfessorTurmaMISI), ByVal LT As List(Of DTOTurmaMISI)) As List(Of DTODisciplinaProfessorTurmaMISI)
        ' If no class in LT has the grouped class's PK_Turma, LD is returned unchanged.
        Dim TurmaAgrup As DTOTurmaMISI = LT.Find(Function(V) V.PK_Turma = IDTurmaAgrupada)

        If Not TurmaAgrup Is Nothing Then
            For Each Disc As DTODisciplinaProfessorTurmaMISI In TurmaAgrup.Lista_Disciplinas

                Dim IDDisciplina As Integer = Disc.PK_Disciplina
                ' The MISI code is held as an Integer, and a discipline is appended only when no
                ' entry in LD has both the same PK_Disciplina and this code, so a discipline
                ' shared by host and grouped class is listed once.
                Dim CodigoDisciplinaMISI As Integer = Disc.CodigoDisciplina_MISI

                If LD.Find(Function(V) V.PK_Disciplina = IDDisciplina And V.CodigoDisciplina_MISI = CodigoDisciplinaMISI) Is Nothing Then
                    'Juntar uma disciplina quando não é a mesma disciplina e a mesma disciplina/turma MISI
                    LD.Add(Disc)
                End If

            Next
        End If

        ' LD is modified in place and also returned, so the additions are visible through the
        ' caller's original list as well as the result.
        Return LD
    End Function

    ''' <summary>
    ''' Maps the distinct situations on all lines of one enrolment to a code: both 6 and 7 give 3,
    ''' only 6 gives 1, only 7 gives 2, and neither, including an enrolment with no lines, gives 0.
    ''' Other situation values never change the result.
    ''' </summary>
    Private Function DaRegimeAlunoRecorrente(ByVal idMatricula As Integer) As Integer
        'Validar regime de matricula do aluno na matricula
        'Enum TipoSituacaoLinhaMatricula
        'Normal = 1
        'Apto = 6
        'NaoApto = 7

        Dim resultado As Integer = 0

        ' Loads every LinhaMatricula whose Fk_Matricula equals idMatricula in one query before any
        ' situation is checked.
        Dim ListaLinhas As InovarRecorrenteDAL.DAL.LinhaMatriculaCollection = _
                        (New InovarRecorrenteDAL.DAL.LinhaMatriculaCollection() _
                        .Where(InovarRecorrenteDAL.DAL.LinhaMatricula.Columns.Fk_Matricula, idMatricula)) _
                        .Load()


        ' Distinct reduces the lines to their situation ids, so lines in situations 6, 6 and 7
        ' yield {6, 7} and the result 3.
        Dim ListaSituacoes As IEnumerable(Of Integer) = (From x As InovarRecorrenteDAL.DAL.LinhaMatricula In ListaLinhas Select x.Fk_SituacaoMatricula).Distinct
        If ListaSituacoes.Contains(6) And ListaSituacoes.Contains(7) Then
            resultado = 3
        ElseIf ListaSituacoes.Contains(6) Then
            resultado = 1
        ElseIf ListaSituacoes.Contains(7) Then
            resultado = 2
        End If

        Return resultado
    End Function

End Class
