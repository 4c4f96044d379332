' Builds the XML fragments of an export for students and classes. DadosAlunos_0M walks up to three
' student lists. For each student it joins an identification, an enrolment and an OutraInformacao
' element under Raiz_0M. DadosTurmas walks the professional and recurrent class lists and skips
' classes that are grouped into another class. For each class it exported, it merges in the
' grouped classes' disciplines, turns them into Professor blocks with Disc_Professor and wraps
' them in a Turma element with RaizT. DaRegimeAlunoRecorrente reads a recurrent enrolment's lines
' and folds their situations into one regime code.
Imports System.Xml.Linq
Imports InovarServices
Imports InovarServices.GLOBAL_
Partial Class OldExport2122
    ''' <summary>
    ''' Optional children stay Nothing when they do not apply, and an embedded Nothing adds no node
    ''' to the literal. The element therefore holds only the applicable NISS or NCGA,
    ''' EscalaoAbonoFamilia and NIF, plus an always-present numSNS.
    ''' </summary>
    Function OutraInformacao_0M(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String, ByVal EscalaoEIniciativas As Integer, ByVal EscalaoAbono As Integer, ByVal TemComputador As Boolean, ByVal TemInternet As Boolean, ByVal nif As Integer, ByVal sns As String) As XElement
        Dim ElementoNISS As XElement = Nothing
        Dim ElementoNCGA As XElement = Nothing
        Dim ElementoEscalaoAbono As XElement = Nothing
        Dim ElementoNIF As XElement = Nothing

        ' Entity 2 yields NISS and entity 3 yields NCGA, each from the same number passed to
        ' UtilXml.ColocaZerosAEsquerda with width 11; any other entity yields neither.
        Select Case SubsidioEntidade
            Case 2
                ElementoNISS = New XElement(XName.Get("NISS", ""))
                ElementoNISS.Add(UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11))

            Case 3
                ElementoNCGA = New XElement(XName.Get("NCGA", ""))
                ElementoNCGA.Add(UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11))
        End Select
        ' An escalão of 0 omits the EscalaoAbonoFamilia element entirely.
        If EscalaoAbono <> 0 Then
            ElementoEscalaoAbono = New XElement(XName.Get("EscalaoAbonoFamilia", ""))
            ElementoEscalaoAbono.Add(EscalaoAbono)
        End If
        ' Only nine-digit values pass, from 100000000 to 999999999. For example, 12345678 is
        ' dropped and 123456789 is written.
        If nif > 99999999 AndAlso nif <= 999999999 Then
            ElementoNIF = New XElement(XName.Get("NIF", ""))
            ElementoNIF.Add(nif)
        End If

        Dim _element As XElement
        ' numSNS is emitted even when sns is empty or Nothing, giving an empty element.
        _element = <OutraInformacao>
                       <%= ElementoNISS %>
                       <%= ElementoNCGA %>
                       <%= ElementoEscalaoAbono %>
                       <%= ElementoNIF %>
                       <numSNS><%= sns %></numSNS>
                   </OutraInformacao>
        Return _element
    End Function
    ''' <summary>
    ''' Variant of OutraInformacao_0M that puts Computador and Internet first, has no escalão, and
    ''' appends NumUnicoAluno last.
    ''' </summary>
    Function OutraInformacaoEFA(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String, ByVal TemComputador As Boolean, ByVal TemInternet As Boolean, ByVal nif As Integer, ByVal sns As String, ByVal numUnicoAluno As String) As XElement
        Dim ElementoNISS As XElement = Nothing
        Dim ElementoNCGA As XElement = Nothing
        Dim ElementoNIF As XElement = Nothing
        Dim ElementoNumUnicoAluno As XElement = Nothing

        Select Case SubsidioEntidade
            Case 2
                ElementoNISS = New XElement(XName.Get("NISS", ""))
                ElementoNISS.Add(UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11))

            Case 3
                ElementoNCGA = New XElement(XName.Get("NCGA", ""))
                ElementoNCGA.Add(UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11))

        End Select
        ' Tabs are removed anywhere in the value and then surrounding spaces are trimmed, so a
        ' tab, a space, 123 and a space becomes 123.
        If numUnicoAluno IsNot Nothing AndAlso numUnicoAluno <> "" Then
            ElementoNumUnicoAluno = New XElement(XName.Get("NumUnicoAluno", ""))
            ElementoNumUnicoAluno.Add(Trim(RTrim(LTrim(Replace(numUnicoAluno, vbTab, "")))))
        End If

        If nif > 99999999 AndAlso nif <= 999999999 Then
            ElementoNIF = New XElement(XName.Get("NIF", ""))
            ElementoNIF.Add(nif)
        End If

        Dim _element As XElement
        _element = <OutraInformacao>
                       <Computador><%= UtilXml.ConvertBooleanParaTexto(TemComputador) %></Computador>
                       <Internet><%= UtilXml.ConvertBooleanParaTexto(TemInternet) %></Internet>
                       <%= ElementoNISS %>
                       <%= ElementoNCGA %>
                       <%= ElementoNIF %>
                       <numSNS><%= sns %></numSNS>
                       <%= ElementoNumUnicoAluno %>
                   </OutraInformacao>
        Return _element
    End Function
    ''' <summary>
    ''' Returns one Raiz_0M element per student, in list order: professional students first, then
    ''' recurrent, then DecLei357.
    ''' </summary>
    Public Function DadosAlunos_0M(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer,
                                  ByVal DataInicio As Date, ByVal DataFim As Date, ByVal DataMaxima As String, ByVal ListaAlunosProfissional As List(Of DALDTOs.DTODadosAlunoMISI),
                                  ByVal ListaAlunosRecorrente As List(Of DALDTOs.DTODadosAlunoMISI), ByVal ListaAlunosDecLei357 As List(Of DALDTOs.DTODadosAlunoMISI)
                                  ) As List(Of XElement)
        Dim _ListaElementos As List(Of XElement) = New List(Of XElement)
        Dim _Ma As XElement
        Dim _Ia As XElement
        Dim _Ra As XElement
        ' The professional and recurrent lists may be Nothing and are then skipped.
        If ListaAlunosProfissional IsNot Nothing Then
            For Each _Aluno In ListaAlunosProfissional
                ' An empty birth-date string is replaced by the current date; IIf evaluates both
                ' branches before choosing.
                _Ia = Identificacao_0M(_Aluno.Nome_Aluno, _Aluno.Tipo_Identificacao, _Aluno.Numero_Identificacao, IIf(_Aluno.Data_Nascimento = "", Date.Now, _Aluno.Data_Nascimento), _Aluno.Sexo_Aluno)
                ' The three leading flags mark the kind of enrolment: professional students pass
                ' True, False, False, and recurrent ones pass False, False, True. FK_AnoTurma
                ' fills two parameters.
                _Ma = Matricula_0M(True, False, False, _Aluno.FK_AnoTurma, _Aluno.FK_AnoTurma, _Aluno.PK_Matricula, _Aluno.PK_Turma, _Aluno.PK_Aluno, AnoLectivo, DataMaxima, _Aluno.Cod_CursoME, _Aluno.Aluno_PIEF)
                _Ra = OutraInformacao_0M(_Aluno.Subsidio_SSCGA, _Aluno.Numero_SSCGA, _Aluno.Escalao_EIniciativas, _Aluno.Escalao_AbonoFamilia, _Aluno.Tem_Computador, _Aluno.Tem_Internet, _Aluno.NIF_Aluno, _Aluno.SNS_Aluno)

                _ListaElementos.Add(Raiz_0M(_Aluno.ID_MatriculaMISI, _Ia, _Ma, _Ra))

            Next
        End If
        If ListaAlunosRecorrente IsNot Nothing Then
            For Each _Aluno In ListaAlunosRecorrente
                _Ia = Identificacao_0M(_Aluno.Nome_Aluno, _Aluno.Tipo_Identificacao, _Aluno.Numero_Identificacao, IIf(_Aluno.Data_Nascimento = "", Date.Now, _Aluno.Data_Nascimento), _Aluno.Sexo_Aluno)
                _Ma = Matricula_0M(False, False, True, _Aluno.FK_AnoTurma, _Aluno.FK_AnoTurma, _Aluno.PK_Matricula, _Aluno.PK_Turma, _Aluno.PK_Aluno, AnoLectivo, DataMaxima, _Aluno.Cod_CursoME, _Aluno.Aluno_PIEF)
                _Ra = OutraInformacao_0M(_Aluno.Subsidio_SSCGA, _Aluno.Numero_SSCGA, _Aluno.Escalao_EIniciativas, _Aluno.Escalao_AbonoFamilia, _Aluno.Tem_Computador, _Aluno.Tem_Internet, _Aluno.NIF_Aluno, _Aluno.SNS_Aluno)

                _ListaElementos.Add(Raiz_0M(_Aluno.ID_MatriculaMISI, _Ia, _Ma, _Ra))
            Next
        End If


        ' This list is read without a Nothing check, so callers must always pass a list, even an
        ' empty one.
        For Each _Aluno In ListaAlunosDecLei357
            ' The cut-off date is rebuilt from the school year instead of DataMaxima; AnoLectivo
            ' 2021 gives "20-08-2021".
            Dim dataMaxima2 = "20-08-" & AnoLectivo
            _Ia = Identificacao_0M(_Aluno.Nome_Aluno, _Aluno.Tipo_Identificacao, _Aluno.Numero_Identificacao, IIf(_Aluno.Data_Nascimento = "", Date.Now, _Aluno.Data_Nascimento), _Aluno.Sexo_Aluno)
            _Ma = Matricula_0M_DecLei357(_Aluno.PK_Matricula, _Aluno.PK_Turma, dataMaxima2)
            _Ra = OutraInformacao_0M(_Aluno.Subsidio_SSCGA, _Aluno.Numero_SSCGA, _Aluno.Escalao_EIniciativas, _Aluno.Escalao_AbonoFamilia, _Aluno.Tem_Computador, _Aluno.Tem_Internet, _Aluno.NIF_Aluno, _Aluno.SNS_Aluno)
            _ListaElementos.Add(Raiz_0M(_Aluno.ID_MatriculaMISI, _Ia, _Ma, _Ra))
        Next
        Return _ListaElementos
    End Function
    ''' <summary>
    ''' Both class lists must be non-Nothing because Count is read directly. A class that is a key
    ''' in the matching grouped dictionary is not exported on its own. Its disciplines are merged
    ''' into the class whose id is the first string of that key's list.
    ''' </summary>
    Public Function DadosTurmas(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal ListaTurmasProfissional As List(Of DALDTOs.DTOTurmaMISI), ByVal ListaTurmasRecorrente As List(Of DALDTOs.DTOTurmaMISI), ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), ByVal ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)), ByVal ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)
        Dim _ListaTurmas As New List(Of XElement)
        Dim _L As List(Of XElement)
        Dim _ListaDisciplinasProfessor As List(Of DALDTOs.DTODisciplinaProfessorTurmaMISI)
        If ListaTurmasProfissional.Count > 0 Then
            For Each _Turma In ListaTurmasProfissional
                ' Being a key means the class was absorbed into another, so it produces no Turma
                ' element.
                If Not ListaTurmaAgrupadasMISI_Prof.ContainsKey(_Turma.PK_Turma) Then
                    _L = Nothing

                    'Procurar se a turma a exportar tem turmas agrupadas
                    _ListaDisciplinasProfessor = _Turma.Lista_Disciplinas
                    For Each key As Integer In ListaTurmaAgrupadasMISI_Prof.Keys
                        ' The first entry of each grouped list must parse as an integer, otherwise
                        ' CInt throws.
                        If CInt(ListaTurmaAgrupadasMISI_Prof(key)(0)) = _Turma.PK_Turma Then
                            ' The merge adds to the list object itself, which is
                            ' _Turma.Lista_Disciplinas. The DTO's own list therefore grows with
                            ' the grouped class's disciplines.
                            _ListaDisciplinasProfessor = JuntaDisciplinasDeTurmasAgrupadas(key, _ListaDisciplinasProfessor, ListaTurmasProfissional)
                        End If
                    Next

                    _L = Disc_Professor(_ListaDisciplinasProfessor)

                    _ListaTurmas.Add(RaizT(_Turma.CodigoEscola_MISI, _Turma.Codigo_Turma, _Turma.NIF_DT, _L))
                End If
            Next

        End If

        ' Same flow as the professional block, checked against the recurrent grouping dictionary
        ' and list.
        If ListaTurmasRecorrente.Count > 0 Then
            For Each _Turma In ListaTurmasRecorrente
                If Not ListaTurmaAgrupadasMISI_Rec.ContainsKey(_Turma.PK_Turma) Then
                    _L = Nothing

                    'Procurar se a turma a exportar tem turmas agrupadas
                    _ListaDisciplinasProfessor = _Turma.Lista_Disciplinas
                    For Each key As Integer In ListaTurmaAgrupadasMISI_Rec.Keys
                        If CInt(ListaTurmaAgrupadasMISI_Rec(key)(0)) = _Turma.PK_Turma Then
                            _ListaDisciplinasProfessor = JuntaDisciplinasDeTurmasAgrupadas(key, _ListaDisciplinasProfessor, ListaTurmasRecorrente)
                        End If
                    Next

                    _L = Disc_Professor(_ListaDisciplinasProfessor)

                    _ListaTurmas.Add(RaizT(_Turma.CodigoEscola_MISI, _Turma.Codigo_Turma, _Turma.NIF_DT, _L))
                End If

            Next
        End If


        Return _ListaTurmas
    End Function
    ''' <summary>
    ''' Embedding the list yields one Professor child per element after the fixed Escola, ID_Turma
    ''' and DT_ou_PT children; the director's NIF is written as DT_ou_PT.
    ''' </summary>
    Private Function RaizT(ByVal CodigoEscola As String,
                      ByVal IDTurma As String,
                      ByVal NIFDirectorTurma As Integer,
                      ByVal Disciplinas As List(Of XElement)) As XElement

        Return <Turma>
                   <Escola><%= CodigoEscola %></Escola>
                   <ID_Turma><%= IDTurma %></ID_Turma>
                   <DT_ou_PT><%= NIFDirectorTurma %></DT_ou_PT>
                   <%= Disciplinas %>
               </Turma>
    End Function
    ''' <summary>
    ''' Groups the rows by the pair CodigoDisciplina and PKDisciplina, producing one Professor
    ''' element per pair in first-seen order. Each element holds one ID_Professor per row of that
    ''' pair. The DataTable is used only as an in-memory store for Select filtering.
    ''' </summary>
    Private Function Disc_Professor(ByVal Lista As List(Of DALDTOs.DTODisciplinaProfessorTurmaMISI)) As List(Of XElement)
        Dim _ListaDE As List(Of XElement) = New List(Of XElement)
        Dim D As New DataTable
        Dim LE As New List(Of String)
        Dim UtilService As New InovarServices.GLOBAL_.UtilService

        D.Columns.Add("PKDisciplina", GetType(Integer))
        D.Columns.Add("CodigoDisciplina", GetType(String))
        D.Columns.Add("Parametro", GetType(String))
        D.Columns.Add("NCProfessor", GetType(String))
        D.Columns.Add("Tempos", GetType(Double))
        D.Columns.Add("ProfessorExterno", GetType(Boolean))
        D.Columns.Add("Duracao", GetType(Integer))
        D.AcceptChanges()
        For Each Linha In Lista
            ' Rows whose MISI discipline code is 0 are dropped before grouping.
            If Linha.CodigoDisciplina_MISI <> 0 Then
                D.Rows.Add({Linha.PK_Disciplina, Linha.CodigoDisciplina_MISI, Linha.Parametro_Disciplina, Linha.NIF_Professor, Linha.Numero_Tempos, Linha.Professor_Externo, Linha.duracaoTempo})
            End If
        Next
        D.AcceptChanges()
        For Each RDisc As DataRow In D.Rows
            ' LE records the pairs already grouped, so only the first row of each pair builds
            ' output. For example, rows A#5, B#6, A#5 give two Professor blocks, with A#5 holding
            ' two ID_Professor entries.
            If LE.Contains(RDisc("CodigoDisciplina") & "#" & RDisc("PKDisciplina")) = False Then
                Dim ListaE As New List(Of XElement)
                ' Single quotes in the code are doubled so the Select filter expression stays
                ' valid.
                Dim R() As Data.DataRow = D.Select("CodigoDisciplina = '" & CStr(RDisc("CodigoDisciplina")).Replace("'", "''") & "' AND PKDisciplina = " & RDisc("PKDisciplina") & "")
                For Each RL In R
                    Dim PE As XElement = Nothing
                    ' FormadorExterno="true" appears only for external teachers. CInt rounds
                    ' Tempos to the nearest even integer on ties, so 2.5 becomes 2.
                    If CBool(RL("ProfessorExterno")) Then
                        Dim p As String = "true"
                        ' The professor number is converted by UtilService.TryGetValue with 0 as
                        ' the fallback.
                        PE = <ID_Professor NrTempos=<%= CInt(RL("Tempos")) %> DuracaoTempos=<%= CInt(RL("Duracao")) %> FormadorExterno=<%= p %>><%= UtilService.TryGetValue(Of Integer)(RL("NCProfessor"), 0) %></ID_Professor>
                    Else
                        PE = <ID_Professor NrTempos=<%= CInt(RL("Tempos")) %> DuracaoTempos=<%= CInt(RL("Duracao")) %>><%= UtilService.TryGetValue(Of Integer)(RL("NCProfessor"), 0) %></ID_Professor>
                    End If


                    ListaE.Add(PE)
                Next
                ' The Parametro attribute is written only when non-blank, and it is taken from the
                ' first row of the pair.
                If Trim(RDisc("Parametro")) = "" Then
                    _ListaDE.Add(<Professor>
                                     <Disciplina><%= CStr(RDisc("CodigoDisciplina")) %></Disciplina>
                                     <%= ListaE %>
                                 </Professor>)
                Else
                    _ListaDE.Add(<Professor>
                                     <Disciplina Parametro=<%= CStr(RDisc("Parametro")) %>><%= CStr(RDisc("CodigoDisciplina")) %></Disciplina>
                                     <%= ListaE %>
                                 </Professor>)
                End If

            End If
            ' The pair is recorded on every row; repeats in LE do not change the Contains check.
            LE.Add(RDisc("CodigoDisciplina") & "#" & RDisc("PKDisciplina"))
        Next

        Return _ListaDE
    End Function


    ''' <summary>
    ''' Looks up the grouped class by id in LT and appends each of its disciplines whose PK and MISI
    ''' code are not already in LD. It changes LD in place and returns it. If the class is not
    ''' found, LD comes back unchanged.
    ''' </summary>
    Private Function JuntaDisciplinasDeTurmasAgrupadas(ByVal IDTurmaAgrupada As Integer, ByVal LD As List(Of DALDTOs.DTODisciplinaProfessorTurmaMISI), LT As List(Of DALDTOs.DTOTurmaMISI)) As List(Of DALDTOs.DTODisciplinaProfessorTurmaMISI)
        Dim TurmaAgrupada As DALDTOs.DTOTurmaMISI = LT.Find(Function(V) V.PK_Turma = IDTurmaAgrupada)
        If TurmaAgrupada IsNot Nothing Then
            'Juntar as turmas agrupadas
            For Each DISC In TurmaAgrupada.Lista_Disciplinas
                If LD.Find(Function(V) V.PK_Disciplina = DISC.PK_Disciplina And V.CodigoDisciplina_MISI = DISC.CodigoDisciplina_MISI) Is Nothing Then
                    LD.Add(DISC)
                End If
            Next
        End If
        Return LD
    End Function


    ''' <summary>
    ''' Loads the recurrent enrolment lines for this matricula and reduces their distinct situations
    ''' to one code.
    ''' </summary>
    Private Function DaRegimeAlunoRecorrente(ByVal idMatricula As Integer) As Integer
        ' When neither situation 6 nor situation 7 is present, the result stays 0.
        Dim _regime As Integer = 0 'temos de obter se é assiduo ou desistente...

        Dim lista2 As InovarRecorrenteDAL.DAL.LinhaMatriculaCollection = New InovarRecorrenteDAL.DAL.LinhaMatriculaCollection().Where(InovarRecorrenteDAL.DAL.LinhaMatricula.Columns.Fk_Matricula, idMatricula).Load()
        Dim lSitMatricula = lista2.Select(Function(x) x.Fk_SituacaoMatricula).Distinct

        'SituacaoMatricula = 6 'Anulado
        'SituacaoMatricula = 7 'Desistente
        If lSitMatricula.Contains(6) And lSitMatricula.Contains(7) Then
            _regime = 3 'Anulado/Desistente
        ElseIf lSitMatricula.Contains(6) Then
            _regime = 1 'Anulado
        ElseIf lSitMatricula.Contains(7) Then
            _regime = 2 'Desistente
        End If

        Return _regime
    End Function

End Class
