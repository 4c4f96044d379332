' Turns lists of student and class records into XML elements for an export, using Visual Basic XML
' literals. On the student side, each enrolment list goes through identification, enrolment and
' extra-information builders, and Raiz_0M wraps the results. On the class side, grouped classes
' are first folded into their host class. Disc_Professor then collapses each class's discipline
' and teacher rows into one Professor element per discipline. The only shared state is the
' discipline list each class carries: the merge step appends to it before Disc_Professor reads it.
' A separate helper queries enrolment lines to derive a recurrent student's regime number.
Imports InovarServices
Imports InovarServices.GLOBAL_.UtilService
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports InovarDal.ACToSQL
Imports SubSonic
Imports Strings = Microsoft.VisualBasic.Strings
Partial Public Class OldExport2324


#Region "DadosTurma"
#End Region

#Region "DadosAlunos"
    ''' <summary>
    ''' Builds the OutraInformacao element for a student. Optional children are built only when
    ''' their input qualifies, and they are left as Nothing otherwise, so LINQ to XML drops them
    ''' from the literal.
    ''' </summary>
    Public Function OutraInformacao_0M(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String, ByVal EscalaoEIniciativas As Integer, ByVal EscalaoAbono As Integer, Optional ByVal TemComputador As Boolean = False, Optional ByVal TemInternet As Boolean = False, Optional ByVal nif As Integer = 0, Optional ByVal sns As String = "") As XElement
        Dim ElemSubsidio As XElement = Nothing
        Dim NCGA As XElement = Nothing
        Dim escalao As XElement = Nothing
        Dim nifAluno As XElement = Nothing
        ' The subsidy number becomes NISS when the entity is 2 and NCGA when it is 3, each passed
        ' through ColocaZerosAEsquerda with length 11. For any other entity value, neither element
        ' appears.
        Select Case SubsidioEntidade
            Case 2
                ElemSubsidio = <NISS><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>
            Case 3
                NCGA = <NCGA><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>
            Case Else

        End Select

        ' A family allowance bracket of 0 omits the element entirely rather than writing a zero.
        If EscalaoAbono <> 0 Then
            escalao = <EscalaoAbonoFamilia><%= EscalaoAbono %></EscalaoAbonoFamilia>
        End If
        ' Only nine-digit values, from 100000000 to 999999999, produce an NIF element. For
        ' example, the default 0 or an eight-digit 12345678 yields no NIF.
        If nif > 99999999 AndAlso nif <= 999999999 Then
            nifAluno = <NIF><%= nif %></NIF>
        End If
        ' Children appear in a fixed order: NISS/NCGA, bracket, NIF, numSNS. numSNS is always
        ' written, even as an empty element when sns is "".
        Dim ElemOutrasInf As XElement = <OutraInformacao>
                                            <%= ElemSubsidio %>
                                            <%= NCGA %>
                                            <%= escalao %>
                                            <%= nifAluno %>
                                            <numSNS><%= sns %></numSNS>
                                        </OutraInformacao>

        Return ElemOutrasInf
    End Function

    ''' <summary>
    ''' Variant of OutraInformacao_0M that always writes Computador and Internet through
    ''' ConvertBooleanParaTexto, has no allowance bracket, and can add a NumUnicoAluno child.
    ''' </summary>
    Public Function OutraInformacaoEFA(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String, Optional ByVal TemComputador As Boolean = False, Optional ByVal TemInternet As Boolean = False, Optional ByVal nif As Integer = 0, Optional ByVal sns As String = "", Optional ByVal numUnicoAluno As String = "") As XElement
        Dim ElemSubsidio As XElement = Nothing
        Dim NCGA As XElement = Nothing
        Dim nifAluno As XElement = Nothing
        Dim NumeroUnicoAluno As XElement = Nothing

        Select Case SubsidioEntidade
            Case 2
                ElemSubsidio = <NISS><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>
            Case 3
                NCGA = <NCGA><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>
            Case Else
        End Select
        ' NumUnicoAluno is added only for a non-empty value; tab characters are removed and
        ' surrounding spaces trimmed before it is written.
        If Not String.IsNullOrEmpty(numUnicoAluno) Then
            NumeroUnicoAluno = <NumUnicoAluno><%= Strings.Trim(Strings.RTrim(Strings.LTrim(Replace(numUnicoAluno, vbTab, "")))) %></NumUnicoAluno>
        End If

        If nif > 99999999 AndAlso nif <= 999999999 Then
            nifAluno = <NIF><%= nif %></NIF>
        End If
        ' Child order here is Computador, Internet, NISS/NCGA, NIF, numSNS, then NumUnicoAluno
        ' last.
        Dim ElemOutrasInf As XElement = <OutraInformacao>
                                            <Computador><%= ConvertBooleanParaTexto(TemComputador) %></Computador>
                                            <Internet><%= ConvertBooleanParaTexto(TemInternet) %></Internet>
                                            <%= ElemSubsidio %>
                                            <%= NCGA %>
                                            <%= nifAluno %>
                                            <numSNS><%= sns %></numSNS>
                                            <%= NumeroUnicoAluno %>
                                        </OutraInformacao>

        Return ElemOutrasInf
    End Function


    ''' <summary>
    ''' Returns one student element per DTO, in list order: professional students first, then
    ''' recurrent, then those under the third list.
    ''' </summary>
    Public Function DadosAlunos_0M(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal DataInicio As DateTime, ByVal DataFim As DateTime, ByVal DataMaxima As String, ByVal ListaAlunosProfissional As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI), ByVal ListaAlunosRecorrente As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI), ByVal ListaAlunosDecLei357 As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI)) As List(Of XElement)


        Dim listaRetorno As New List(Of XElement)


        ''Criar Elementos dos alunos
        If Not ListaAlunosProfissional Is Nothing Then
            ' Each professional student is built in the same sequence: identification, enrolment,
            ' extra information, then wrapped by Raiz_0M under the student's ID_MatriculaMISI. An
            ' empty birth date is replaced by the current date and time.
            For Each aluno As InovarServices.DALDTOs.DTODadosAlunoMISI In ListaAlunosProfissional
                ''Carregar elementos identificação dos alunos
                Dim Identificacao As XElement = Identificacao_0M(aluno.Nome_Aluno, aluno.Tipo_Identificacao, aluno.Numero_Identificacao, IIf(aluno.Data_Nascimento = "", Date.Now, aluno.Data_Nascimento), aluno.Sexo_Aluno)

                ' The first three boolean flags are True, False, False for professional
                ' enrolments, while the recurrent loop below passes False, False, True. The
                ' year-class key is passed twice.
                Dim Matricula As XElement = Matricula_0M(True, False, False, aluno.FK_AnoTurma, aluno.FK_AnoTurma, aluno.PK_Matricula, aluno.PK_Turma, aluno.PK_Aluno, AnoLectivo, DataMaxima, aluno.Cod_CursoME, aluno.Aluno_PIEF)

                Dim OutrasInformacoes As XElement = OutraInformacao_0M(aluno.Subsidio_SSCGA, aluno.Numero_SSCGA, aluno.Escalao_EIniciativas, aluno.Escalao_AbonoFamilia, aluno.Tem_Computador, aluno.Tem_Internet, aluno.NIF_Aluno, aluno.SNS_Aluno)

                ''Criar o elemento aluno com a identificacao e matricula
                listaRetorno.Add(Raiz_0M(aluno.ID_MatriculaMISI, Identificacao, Matricula, OutrasInformacoes))
            Next

        End If
        ''Criarlista de elementos XML com os alunos em matriculas recorrentes
        If Not ListaAlunosRecorrente Is Nothing Then
            ' Same construction as the professional loop; only the enrolment flags differ. This
            ' list, like the first, is skipped when it is Nothing.
            For Each aluno As InovarServices.DALDTOs.DTODadosAlunoMISI In ListaAlunosRecorrente
                ''Carregar elementos identificação dos alunos
                Dim Identificacao As XElement = Identificacao_0M(aluno.Nome_Aluno, aluno.Tipo_Identificacao, aluno.Numero_Identificacao, IIf(aluno.Data_Nascimento = "", Date.Now, aluno.Data_Nascimento), aluno.Sexo_Aluno)

                ''Recorrente
                Dim Matricula As XElement = Matricula_0M(False, False, True, aluno.FK_AnoTurma, aluno.FK_AnoTurma, aluno.PK_Matricula, aluno.PK_Turma, aluno.PK_Aluno, AnoLectivo, DataMaxima, aluno.Cod_CursoME, aluno.Aluno_PIEF)
                Dim OutrasInformacoes As XElement = OutraInformacao_0M(aluno.Subsidio_SSCGA, aluno.Numero_SSCGA, aluno.Escalao_EIniciativas, aluno.Escalao_AbonoFamilia, aluno.Tem_Computador, aluno.Tem_Internet, aluno.NIF_Aluno, aluno.SNS_Aluno)

                ''Criar o elemento aluno com a identificacao e matricula
                listaRetorno.Add(Raiz_0M(aluno.ID_MatriculaMISI, Identificacao, Matricula, OutrasInformacoes))
            Next

        End If


        ' This list is iterated without a Nothing check, so callers must pass at least an empty
        ' list.
        For Each Dt As InovarServices.DALDTOs.DTODadosAlunoMISI In ListaAlunosDecLei357
            ' The end date is a fixed day and month joined to the school year, e.g. AnoLectivo
            ' 2024 gives "20-08-2024". It is handed to Matricula_0M_DecLei357 as a string.
            Dim DataFimDecLei357 = "20-08-" & AnoLectivo
            Dim Identificacao As XElement = Identificacao_0M(Dt.Nome_Aluno, Dt.Tipo_Identificacao, Dt.Numero_Identificacao, IIf(Dt.Data_Nascimento = "", Date.Now, Dt.Data_Nascimento), Dt.Sexo_Aluno)
            Dim Matricula As XElement = Matricula_0M_DecLei357(Dt.PK_Matricula, Dt.PK_Turma, DataFimDecLei357)
            Dim OutrasInformacoes As XElement = OutraInformacao_0M(Dt.Subsidio_SSCGA, Dt.Numero_SSCGA, Dt.Escalao_EIniciativas, Dt.Escalao_AbonoFamilia, Dt.Tem_Computador, Dt.Tem_Internet, Dt.NIF_Aluno, Dt.SNS_Aluno)
            listaRetorno.Add(Raiz_0M(Dt.ID_MatriculaMISI, Identificacao, Matricula, OutrasInformacoes))
        Next

        ' Professional and recurrent enrolments that appear in both lists produce two separate
        ' elements; nothing here removes duplicates.
        Return listaRetorno
    End Function
#End Region

#Region "DadosTurmas"
    ''' <summary>
    ''' Produces one Turma element per class in the professional and recurrent lists. The Count
    ''' checks require both lists to be non-Nothing, and the two grouping dictionaries that drive
    ''' the merge must also be non-Nothing.
    ''' </summary>
    Public Function DadosTurmas(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal ListaTurmasProfissional As List(Of InovarServices.DALDTOs.DTOTurmaMISI), ByVal ListaTurmasRecorrente As List(Of InovarServices.DALDTOs.DTOTurmaMISI), ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), ByVal ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)), ByVal ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)
        Dim ListaRetorno As New List(Of XElement)

        ''LISTAS TURMAS/DISCIPLINAS/PROFESSORES
        If ListaTurmasProfissional.Count > 0 Then

            For Each Turma As InovarServices.DALDTOs.DTOTurmaMISI In ListaTurmasProfissional


                ' A class whose PK is a key in the grouping dictionary is a grouped class and gets
                ' no element of its own. Its disciplines reach the output through its host class
                ' instead.
                If Not ListaTurmaAgrupadasMISI_Prof.ContainsKey(Turma.PK_Turma) Then
                    'Não é turma agrupada 
                    ''Criar elemento turmas
                    Dim DisciplinasProfs As List(Of XElement) = Nothing
                    Dim ListaDisciplinasProfessor As List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI) = Turma.Lista_Disciplinas
                    ' Every grouping entry whose first string equals this class's PK names this
                    ' class as host. For example, an entry {12: {"5"}} makes class 5 absorb the
                    ' disciplines of class 12.
                    For Each turmaAgrup As Integer In ListaTurmaAgrupadasMISI_Prof.Keys
                        ' Each value list must hold at least one element convertible by CInt,
                        ' otherwise this line throws.
                        If CInt(ListaTurmaAgrupadasMISI_Prof(turmaAgrup)(0)) = Turma.PK_Turma Then
                            ListaDisciplinasProfessor = JuntaDisciplinasDeTurmasAgrupadas(turmaAgrup, ListaDisciplinasProfessor, ListaTurmasProfissional)
                        End If
                    Next
                    ' The merged list is only read from here on; Disc_Professor groups it into
                    ' Professor elements.
                    DisciplinasProfs = Disc_Professor(ListaDisciplinasProfessor)

                    ListaRetorno.Add(RaizT(Turma.CodigoEscola_MISI, Turma.Codigo_Turma, Turma.NIF_DT, DisciplinasProfs))
                End If
            Next
        End If
        ' Repeats the professional logic with the recurrent dictionary. Host and grouped classes
        ' are looked up only within the recurrent list.
        If ListaTurmasRecorrente.Count > 0 Then

            For Each Turma As InovarServices.DALDTOs.DTOTurmaMISI In ListaTurmasRecorrente

                If Not ListaTurmaAgrupadasMISI_Rec.ContainsKey(Turma.PK_Turma) Then
                    'Não é turma agrupada 
                    ''Criar elemento turmas
                    Dim DisciplinasProfs As List(Of XElement) = Nothing
                    Dim ListaDisciplinasProfessor As List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI) = Turma.Lista_Disciplinas
                    For Each turmaAgrup As Integer In ListaTurmaAgrupadasMISI_Rec.Keys
                        If CInt(ListaTurmaAgrupadasMISI_Rec(turmaAgrup)(0)) = Turma.PK_Turma Then
                            ListaDisciplinasProfessor = JuntaDisciplinasDeTurmasAgrupadas(turmaAgrup, ListaDisciplinasProfessor, ListaTurmasRecorrente)
                        End If
                    Next
                    DisciplinasProfs = Disc_Professor(ListaDisciplinasProfessor)

                    ListaRetorno.Add(RaizT(Turma.CodigoEscola_MISI, Turma.Codigo_Turma, Turma.NIF_DT, DisciplinasProfs))
                End If

            Next

        End If


        Return ListaRetorno
    End Function

    ''' <summary>
    ''' Wraps a class's school code, class identifier and director NIF (written as DT_ou_PT) around
    ''' its Professor elements. An empty discipline list yields a Turma with just those three
    ''' children.
    ''' </summary>
    Private Function RaizT(ByVal CodigoEscola As String, ByVal IDTurma As String, ByVal NIFDirectorTurma As Integer, ByVal Disciplinas As List(Of XElement)) As XElement
        Dim ElemT As XElement = <Turma>
                                    <Escola><%= CodigoEscola %></Escola>
                                    <ID_Turma><%= IDTurma %></ID_Turma>
                                    <DT_ou_PT><%= NIFDirectorTurma %></DT_ou_PT>
                                    <%= Disciplinas %>
                                </Turma>

        Return ElemT
    End Function

    ''' <summary>
    ''' Groups discipline rows by the pair (MISI code, discipline PK) and emits one Professor
    ''' element per pair, in order of first appearance, with one ID_Professor child per row of that
    ''' pair.
    ''' </summary>
    Private Function Disc_Professor(ByVal Lista As List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI)) As List(Of XElement)
        Dim ListaRetorno As New List(Of XElement)
        ''Agrupar resultados por código dariciplina e depois por nif_professor

        Dim Tabela As New DataTable
        Dim DisciplinasProcessada As New List(Of String)
        Dim servUtil As New InovarServices.GLOBAL_.UtilService

        Tabela.Columns.Add("PKDisciplina", GetType(Integer))
        Tabela.Columns.Add("CodigoDisciplina", GetType(String))
        Tabela.Columns.Add("Parametro", GetType(String))
        Tabela.Columns.Add("NCProfessor", GetType(String))
        Tabela.Columns.Add("Tempos", GetType(Double))
        Tabela.Columns.Add("ProfessorExterno", GetType(Boolean))
        Tabela.Columns.Add("Duracao", GetType(Integer))

        Tabela.AcceptChanges()

        ''Agrupar resultados por código dariciplina e depois por nif_professor
        For Each L As InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI In Lista
            ' Rows with MISI discipline code 0 are left out of the table, so they never appear in
            ' the output.
            If L.CodigoDisciplina_MISI <> 0 Then
                Tabela.Rows.Add(L.PK_Disciplina, L.CodigoDisciplina_MISI, L.Parametro_Disciplina, L.NIF_Professor, L.Numero_Tempos, L.Professor_Externo, L.duracaoTempo)
            End If
        Next

        Tabela.AcceptChanges()

        For Each L As DataRow In Tabela.Rows

            ' The composite key "code#pk" keeps two disciplines sharing a MISI code but differing
            ' in PK as separate groups. For example, rows (101,7,A), (101,7,B) and (101,9,C) give
            ' a 101#7 group with two teachers and a 101#9 group with one.
            If Not DisciplinasProcessada.Contains(L("CodigoDisciplina") & "#" & L("PKDisciplina")) Then
                Dim LP As New List(Of XElement)

                ' Single quotes in the code are doubled so the DataTable filter expression stays a
                ' valid string literal.
                For Each P As DataRow In Tabela.Select("CodigoDisciplina = '" & CStr(L("CodigoDisciplina")).Replace("'", "''") & "' AND PKDisciplina = " & L("PKDisciplina") & "")

                    Dim ElemId_Prof As XElement = Nothing

                    If P("ProfessorExterno") Then
                        Dim ProfExtrn As String = "true"
                        ' CInt on the Double tempos value uses banker's rounding, so 2.5 becomes 2
                        ' and 3.5 becomes 4. The teacher value goes to TryGetValue(Of Integer)
                        ' with 0 as its second argument. The FormadorExterno attribute is written
                        ' only for external teachers.
                        ElemId_Prof = <ID_Professor NrTempos=<%= CInt(P("Tempos")) %> DuracaoTempos=<%= CInt(P("Duracao")) %> FormadorExterno=<%= ProfExtrn %>><%= servUtil.TryGetValue(Of Integer)(P("NCProfessor"), 0) %></ID_Professor>

                    Else
                        ElemId_Prof = <ID_Professor NrTempos=<%= CInt(P("Tempos")) %> DuracaoTempos=<%= CInt(P("Duracao")) %>><%= servUtil.TryGetValue(Of Integer)(P("NCProfessor"), 0) %></ID_Professor>
                    End If

                    LP.Add(ElemId_Prof)
                Next

                Dim ElemProf As XElement

                ' The Parametro attribute is written only when the parameter is non-blank after
                ' trimming; otherwise Disciplina carries only the code.
                If Strings.Trim(L("Parametro")) = "" Then
                    ElemProf = <Professor>
                                   <Disciplina><%= CStr(L("CodigoDisciplina")) %></Disciplina>
                                   <%= LP %>
                               </Professor>
                Else
                    ElemProf = <Professor>
                                   <Disciplina Parametro=<%= CStr(L("Parametro")) %>><%= CStr(L("CodigoDisciplina")) %></Disciplina>
                                   <%= LP %>
                               </Professor>
                End If
                ListaRetorno.Add(ElemProf)

            End If
            ' The key is recorded after every row, so later rows of an already emitted group are
            ' skipped at the check above.
            DisciplinasProcessada.Add(L("CodigoDisciplina") & "#" & L("PKDisciplina"))
        Next
        Return ListaRetorno
    End Function

    ''' <summary>
    ''' Appends the disciplines of the grouped class to LD and returns that same list. If the
    ''' grouped class is not found in LT, LD comes back unchanged.
    ''' </summary>
    Private Function JuntaDisciplinasDeTurmasAgrupadas(ByVal IDTurmaAgrupada As Integer, ByVal LD As List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI), ByVal LT As List(Of InovarServices.DALDTOs.DTOTurmaMISI)) As List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI)
        Dim TurmaAgrup As InovarServices.DALDTOs.DTOTurmaMISI = LT.Find(Function(V) V.PK_Turma = IDTurmaAgrupada)
        If Not TurmaAgrup Is Nothing Then
            For Each D As InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI In TurmaAgrup.Lista_Disciplinas
                ' A discipline is added only when no entry in LD already has the same PK and MISI
                ' code pair. Because LD grows during the loop, repeats within the grouped class
                ' are also skipped.
                If LD.Find(Function(V) V.PK_Disciplina = D.PK_Disciplina And V.CodigoDisciplina_MISI = D.CodigoDisciplina_MISI) Is Nothing Then
                    LD.Add(D)
                End If
            Next
        End If

        Return LD
    End Function

#End Region

#Region "Matriculas/Turmas"

#End Region

#Region "Alunos"

#End Region

    ''' <summary>
    ''' Loads every enrolment line of the given enrolment through SubSonic and reduces their
    ''' situation values to a distinct set, which decides the regime number.
    ''' </summary>
    Private Function DaRegimeAlunoRecorrente(ByVal idMatricula As Integer) As Integer
        Dim ListaLM As InovarRecorrenteDAL.DAL.LinhaMatriculaCollection = New InovarRecorrenteDAL.DAL.LinhaMatriculaCollection().Where(InovarRecorrenteDAL.DAL.LinhaMatricula.Columns.Fk_Matricula, idMatricula).Load()
        ''NumeroDistinctDeSituacoesDelasDasMatriculas
        Dim NumeroSituacoesDaslinhasMatricula As IEnumerable(Of Integer) = (From x In ListaLM Select x.Fk_SituacaoMatricula).Distinct()
        ' Left at its default 0 when the lines contain neither situation 6 nor 7, including when
        ' the enrolment has no lines at all.
        Dim regime As Integer

        ' The combined case must be tested first. Otherwise an enrolment holding both situations
        ' would stop at the branch for 6 alone and return 1 instead of 3.
        If NumeroSituacoesDaslinhasMatricula.Contains(6) And NumeroSituacoesDaslinhasMatricula.Contains(7) Then
            ''Regime de Ensincio Individual
            regime = 3
        ElseIf NumeroSituacoesDaslinhasMatricula.Contains(6) Then
            ''Regime a tempo inteiro MCO
            regime = 1
        ElseIf NumeroSituacoesDaslinhasMatricula.Contains(7) Then
            ''Regime de Ensincio Individual
            regime = 2
        End If

        Return regime
    End Function

End Class
