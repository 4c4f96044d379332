' Builds the XML fragments that describe secondary-level students for an export: per-period, final
' (FN) and exam (EX) grade blocks, the OutraInformacao block of social and identification data,
' and the list of per-student records for the 0M export. The three grade methods share one
' pattern. Each walks a list of DTOClassificacoesMISI, skips rows without a discipline code and
' emits one Classificacoes element per kept row. It wraps those rows in a single AvaliacaoDesc
' tagged with the evaluation type, but only when at least one row was kept. DadosAlunos_0M passes
' every student through Identificacao_0M, a Matricula builder and OutraInformacao_0M, then
' collects what Raiz_0M returns.
Imports System.Xml.Linq
Imports InovarServices
Imports InovarServices.EnsinoRegular
Imports InovarServices.EnsinoSecundario
Imports InovarServices.UtilXml
Imports System.Data.OleDb
Imports System.Net.Mail
Imports InovarServices.DALDTOs

Partial Public Class OldExport1920
    ''' <summary>
    ''' Returns a list with either zero or one AvaliacaoDesc element, so a caller can append the
    ''' result without checking it first. An empty ListaClassificacoes, or one where every row is
    ''' filtered out, yields an empty list.
    ''' </summary>
    Public Function ClassificacoesSecundario(ByVal TipoAval As String, ByVal IDTurma As Integer, ByVal IDMatricula As Integer, ByVal ListaClassificacoes As List(Of DTOClassificacoesMISI), ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)

            Dim ListaAval As New List(Of XElement)
            Dim ListaAvals As New List(Of XElement)
            ' "P1", "P2" and "P3" map to periods 1 to 3. Any other TipoAval leaves the period at
            ' 0, so only absence rows whose Periodo_Lectivo is 0 are counted.
            Dim periodoLectivo As Integer = 0
            Select Case TipoAval
                Case "P1"
                    periodoLectivo = 1
                Case "P2"
                    periodoLectivo = 2
                Case "P3"
                    periodoLectivo = 3
            End Select

            ' Set by the first row that passes both filters. At the end it decides whether
            ' AvaliacaoDesc is emitted at all, so a student with no exportable disciplines
            ' produces nothing rather than a bare TipoAval.
            Dim temClassificacao As Boolean = False


            For Each classificacao As DTOClassificacoesMISI In ListaClassificacoes
                ' Rows flagged as hidden are dropped here. FN and EX below have no such check and
                ' take every row that has a code.
                If classificacao.Mostra_Disciplina Then
                    ' A blank, whitespace-only or "0" code means there is no discipline to report,
                    ' and the row is skipped entirely.
                    If Not (Trim(classificacao.CodMISI_Disc) = "" Or classificacao.CodMISI_Disc = "0") Then
                        temClassificacao = True
                        Dim Disciplina As XElement = Nothing
                        Dim Averbamento As XElement = Nothing

                        ' The Parametro attribute is written only when the parameter has non-blank
                        ' text; otherwise the element carries the code alone.
                        If Trim(classificacao.Parametro_Disciplina) <> "" Then
                            Disciplina = <Disciplina Parametro=<%= classificacao.Parametro_Disciplina %>><%= classificacao.CodMISI_Disc %></Disciplina>
                        Else
                            Disciplina = <Disciplina><%= classificacao.CodMISI_Disc %></Disciplina>
                        End If

                        ' A non-zero FK_Alinea adds an Averbamento with the text cut to its first
                        ' 255 characters. When Averbamento stays Nothing, the embedded expression
                        ' adds no content, so the element is simply absent from the output.
                        If classificacao.FK_Alinea <> 0 Then
                            Averbamento = <Averbamento><%= Mid(classificacao.Alinea_Disciplina, 1, 255) %></Averbamento>
                        End If

                        Dim FaltasJust As Integer = 0
                        Dim FaltasInjust As Integer = 0

                        ' A student missing from the dictionary gets 0 and 0. Otherwise every
                        ' absence row matching this class, this curriculum entry and the chosen
                        ' period is summed. For example, two rows with 2 and 3 justified absences
                        ' give 5.
                        If ListaFaltas.ContainsKey(IDMatricula) Then
                            For Each Faltas As DTOFaltasMISI In ListaFaltas(IDMatricula)
                                If Faltas.FK_Turma = IDTurma And Faltas.FK_MatrizCurricular = classificacao.FK_MatrizCurricular And Faltas.Periodo_Lectivo = periodoLectivo Then
                                    FaltasJust += Faltas.Faltas_Justificadas
                                    FaltasInjust += Faltas.Faltas_Injustificadas
                                End If
                            Next
                        End If

                        ' A grade of "0" is sent as empty text, and any other grade is cut to 32
                        ' characters. Each absence total is capped at 300, so a sum of 312 is sent
                        ' as 300.
                        ListaAval.Add(
                        <Classificacoes>
                            <%= Disciplina %>
                            <Classificacao><%= Mid(If(classificacao.Nota_Disciplina = "0", "", classificacao.Nota_Disciplina), 1, 32) %></Classificacao>
                            <%= Averbamento %>
                            <FaltasJustificadas><%= IIf(FaltasJust > 300, 300, FaltasJust) %></FaltasJustificadas>
                            <FaltasInjustificadas><%= IIf(FaltasInjust > 300, 300, FaltasInjust) %></FaltasInjustificadas>
                        </Classificacoes>)
                    End If
                End If
            Next

            If temClassificacao Then
                ListaAvals.Add(
                <AvaliacaoDesc>
                    <TipoAval><%= TipoAval %></TipoAval>
                    <%= ListaAval %>
                </AvaliacaoDesc>)
            End If
            Return ListaAvals
    End Function

    ''' <summary>
    ''' Final-grade variant. It reads NotaFinal_Disciplina instead of the period grade, ignores
    ''' Mostra_Disciplina, and adds up absences over the whole year instead of one period.
    ''' </summary>
    Public Function ClassificacoesSecundario_FN(ByVal IDTurma As Integer, ByVal IDMatricula As Integer, ByVal IDAluno As Integer, ByVal ListaClassificacoes As List(Of DTOClassificacoesMISI), ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)

        Dim ListaAval As New List(Of XElement)
        Dim ListaAvals As New List(Of XElement)
        Dim TipoAval As String = "FN"
        Dim serv As New MISIService()
        Dim temClassificacao As Boolean = False

        For Each Classificacao As DTOClassificacoesMISI In ListaClassificacoes
            If Not (Trim(Classificacao.CodMISI_Disc) = "" Or Classificacao.CodMISI_Disc = "0") Then
                temClassificacao = True
                Dim Disciplina As XElement = Nothing
                Dim Exame As XElement = Nothing
                If Trim(Classificacao.Parametro_Disciplina) <> "" Then
                    Disciplina = <Disciplina Parametro=<%= Classificacao.Parametro_Disciplina %>><%= Classificacao.CodMISI_Disc %></Disciplina>
                Else
                    Disciplina = <Disciplina><%= Classificacao.CodMISI_Disc %></Disciplina>
                End If

                ' Receives the same "0"-to-empty and 32-character treatment as the period grade
                ' when the element is built.
                Dim notaFinal As String = Classificacao.NotaFinal_Disciplina

                Dim FaltasJust As Integer = 0
                Dim FaltasInjust As Integer = 0

                If ListaFaltas.ContainsKey(IDMatricula) Then
                    For Each Faltas As DTOFaltasMISI In ListaFaltas(IDMatricula)
                        ' The test Periodo_Lectivo <= 3 takes periods 1, 2 and 3 together, as well
                        ' as any row with 0 or a lower value. For example, 4, 6 and 2 unjustified
                        ' absences across the three periods give 12.
                        If Faltas.FK_Turma = IDTurma And Faltas.FK_MatrizCurricular = Classificacao.FK_MatrizCurricular And Faltas.Periodo_Lectivo <= 3 Then
                            FaltasJust += Faltas.Faltas_Justificadas
                            FaltasInjust += Faltas.Faltas_Injustificadas
                        End If
                    Next
                End If

                ' Exame is never assigned, so the embedded expression adds nothing and no exam
                ' element appears between Classificacao and the absence counts.
                ListaAval.Add(
                <Classificacoes>
                    <%= Disciplina %>
                    <Classificacao><%= Mid(If(notaFinal = "0", "", notaFinal), 1, 32) %></Classificacao>
                    <%= Exame %>
                    <FaltasJustificadas><%= IIf(FaltasJust > 300, 300, FaltasJust) %></FaltasJustificadas>
                    <FaltasInjustificadas><%= IIf(FaltasInjust > 300, 300, FaltasInjust) %></FaltasInjustificadas>
                </Classificacoes>)
            End If
        Next
        If temClassificacao Then
            ListaAvals.Add(
            <AvaliacaoDesc>
                <TipoAval><%= TipoAval %></TipoAval>
                <%= ListaAval %>
            </AvaliacaoDesc>)
        End If
        Return ListaAvals
    End Function

    ''' <summary>
    ''' Exam variant. ListaFaltas is never read, and both absence counts are written as the literal
    ''' 0.
    ''' </summary>
    Public Function ClassificacoesSecundario_EX(ByVal IDTurma As Integer, ByVal ListaClassificacoes As List(Of DTOClassificacoesMISI), ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)

        Dim ListaAval As New List(Of XElement)
        Dim ListaAvals As New List(Of XElement)
        Dim TipoAval As String = "EX"
        Dim serv As New MISIService()
        Dim temClassificacao As Boolean = False

        For Each Classificacao As DTOClassificacoesMISI In ListaClassificacoes
            If Not (Trim(Classificacao.CodMISI_Disc) = "" Or Classificacao.CodMISI_Disc = "0") Then
                Dim nota As String = ""
                ' The values "-2", "-1", "" and "0" in Nota_Exame all produce an empty
                ' Classificacao. Any other value is kept, cut to 32 characters.
                If Not (New String() {"-2", "-1", "", "0"}.Contains(Classificacao.Nota_Exame)) Then
                    nota = Mid(Classificacao.Nota_Exame, 1, 32)
                End If

                ' Set for every row with a discipline code, whatever its exam grade. A discipline
                ' without a valid exam grade therefore still produces a Classificacoes entry, with
                ' an empty Classificacao.
                temClassificacao = True
                Dim Disciplina As XElement = Nothing
                Dim Averbamento As XElement = Nothing
                If Trim(Classificacao.Parametro_Disciplina) <> "" Then
                    Disciplina = <Disciplina Parametro=<%= Classificacao.Parametro_Disciplina %>><%= Classificacao.CodMISI_Disc %></Disciplina>
                Else
                    Disciplina = <Disciplina><%= Classificacao.CodMISI_Disc %></Disciplina>
                End If

                ' 2014-10-14: Questao folha verde. 
                ' Nas avaliações "FN" e "EX" as classificações no ensino regular são para enviar as faltas a 0 e a descrição deve ser enviada vazia.

                ListaAval.Add(
                <Classificacoes>
                    <%= Disciplina %>
                    <Classificacao><%= If(nota = "0", "", nota) %></Classificacao>
                    <%= Averbamento %>
                    <FaltasJustificadas>0</FaltasJustificadas>
                    <FaltasInjustificadas>0</FaltasInjustificadas>
                </Classificacoes>)
            End If
        Next
        If temClassificacao Then
            ListaAvals.Add(
            <AvaliacaoDesc>
                <TipoAval><%= TipoAval %></TipoAval>
                <%= ListaAval %>
            </AvaliacaoDesc>)
        End If
        Return ListaAvals
    End Function
    ''' <summary>
    ''' Computador and Internet are always emitted. NISS, NCGA, EscalaoAbonoFamilia and NIF appear
    ''' only when their variable was assigned, because embedded Nothing values add no content.
    ''' </summary>
    Public Function OutraInformacao(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String, ByVal EscalaoEIniciativas As Integer, ByVal EscalaoAbono As Integer, ByVal TemComputador As Boolean, ByVal TemInternet As Boolean, ByVal nif As Integer) As XElement
        Dim NISS As XElement = Nothing
        Dim NCGA As XElement = Nothing
        Dim CartaoCidadao As XElement = Nothing
        Dim AbonoFamilia As XElement = Nothing
        Dim ElementoNIF As XElement = Nothing

        ' Only entity code 2 (NISS) and code 3 (NCGA) produce a number element. In both cases the
        ' number goes through ColocaZerosAEsquerda with width 11. Any other code leaves both
        ' elements out.
        Select Case SubsidioEntidade
            Case 2 ' EntidadeResponsavel = Seg.Social
                NISS = <NISS><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>
            Case 3 ' EntidadeResponsavel = Misericórdia
                NCGA = <NCGA><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>
        End Select

        'Se o campo "Escalao do Abono" nao for zero ou em branco
        If EscalaoAbono <> 0 Then
            ' Any non-zero escalão is written as is. Zero omits the element.
            AbonoFamilia = <EscalaoAbonoFamilia><%= EscalaoAbono %></EscalaoAbonoFamilia> 'CAMPO CMNME ...DEVERÁ SER DO MUNICÍPIO
        End If
        ' Accepts exactly nine-digit values, from 100000000 to 999999999. For example, 12345678
        ' has eight digits and produces no NIF element, and so do zero and negative values.
        If nif > 99999999 And nif <= 999999999 Then
            ElementoNIF = <NIF><%= nif %></NIF>
        End If
        Return <OutraInformacao>
                   <Computador><%= ConvertBooleanParaTexto(TemComputador) %></Computador>
                   <Internet><%= ConvertBooleanParaTexto(TemInternet) %></Internet>
                   <%= NISS %>
                   <%= NCGA %>
                   <%= CartaoCidadao %>
                   <%= AbonoFamilia %>
                   <%= ElementoNIF %>
               </OutraInformacao>
    End Function

    ''' <summary>
    ''' Applies the same NISS, NCGA, abono and NIF rules as OutraInformacao but never emits
    ''' Computador or Internet. DadosAlunos_0M uses this version for every category of student.
    ''' </summary>
    Public Function OutraInformacao_0M(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String, ByVal EscalaoEIniciativas As Integer, ByVal EscalaoAbono As Integer, ByVal TemComputador As Boolean, ByVal TemInternet As Boolean, ByVal nif As Integer) As XElement
        Dim NISS As XElement = Nothing
        Dim NCGA As XElement = Nothing
        Dim AbonoFamilia As XElement = Nothing
        Dim ElementoNIF As XElement = Nothing

        Select Case SubsidioEntidade
            Case 2 ' EntidadeResponsavel = Seg.Social
                NISS = <NISS><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>
            Case 3 ' EntidadeResponsavel = Misericórdia
                NCGA = <NCGA><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>
        End Select

        'Se o campo "Escalao do Abono" nao for zero ou em branco
        If EscalaoAbono <> 0 Then
            AbonoFamilia = <EscalaoAbonoFamilia><%= EscalaoAbono %></EscalaoAbonoFamilia> 'CAMPO CMNME ...DEVERÁ SER DO MUNICÍPIO
        End If
        If nif > 99999999 And nif <= 999999999 Then
            ElementoNIF = <NIF><%= nif %></NIF>
        End If
        Return <OutraInformacao>
                   <%= NISS %>
                   <%= NCGA %>
                   <%= AbonoFamilia %>
                   <%= ElementoNIF %>
               </OutraInformacao>
    End Function

    ''' <summary>
    ''' Variant with no abono family step. It keeps the Computador and Internet flags, the
    ''' entity-code switch and the nine-digit NIF check.
    ''' </summary>
    Public Function OutraInformacaoEFA(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String, ByVal TemComputador As Boolean, ByVal TemInternet As Boolean, ByVal nif As Integer) As XElement
        Dim NISS As XElement = Nothing
        Dim NCGA As XElement = Nothing
        Dim ElementoNIF As XElement = Nothing

        Select Case SubsidioEntidade
            Case 2 ' EntidadeResponsavel = Seg.Social
                NISS = <NISS><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>
            Case 3 ' EntidadeResponsavel = Misericórdia
                NCGA = <NCGA><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>
        End Select
        If nif > 99999999 And nif <= 999999999 Then
            ElementoNIF = <NIF><%= nif %></NIF>
        End If
        Return <OutraInformacao>
                   <Computador><%= ConvertBooleanParaTexto(TemComputador) %></Computador>
                   <Internet><%= ConvertBooleanParaTexto(TemInternet) %></Internet>
                   <%= NISS %>
                   <%= NCGA %>
                   <%= ElementoNIF %>
               </OutraInformacao>
    End Function
    ''' <summary>
    ''' Output order is professional, then recurrent, then EFA, then Dec-Lei 357 students, each in
    ''' list order. Every student becomes one Raiz_0M element built from ID_MatriculaMISI and three
    ''' sub-elements. A Nothing list is skipped for the first three categories.
    ''' </summary>
    Public Function DadosAlunos_0M(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal DataMaxima As String, ListaAlunosProfissional As List(Of DTODadosAlunoMISI), ListaAlunosRecorrente As List(Of DTODadosAlunoMISI), ListaAlunosEFA As List(Of DTODadosAlunoMISI), ListaAlunosDecLei357 As List(Of DTODadosAlunoMISI)) As List(Of XElement)

        Dim ListaAlunos As New List(Of XElement)
        'Profissionais
        If Not ListaAlunosProfissional Is Nothing Then
            For Each aluno In ListaAlunosProfissional
                ' An empty Data_Nascimento passes the current date in place of a birth date. IIf
                ' evaluates both branches before choosing, so both values are computed for every
                ' student.
                Dim Identificacao = Identificacao_0M(aluno.Nome_Aluno, aluno.Tipo_Identificacao, aluno.Numero_Identificacao, IIf(aluno.Data_Nascimento = "", Date.Now, aluno.Data_Nascimento), aluno.Sexo_Aluno)
                ' Professional and recurrent students differ only in which of the first three
                ' flags is True. FK_AnoTurma is passed for both of the year positions.
                Dim Matricula = Matricula_0M(True, False, False, aluno.FK_AnoTurma, aluno.FK_AnoTurma, aluno.PK_Matricula, aluno.PK_Turma, aluno.PK_Aluno, AnoLectivo, DataMaxima, aluno.Cod_CursoME, aluno.Aluno_PIEF)
                Dim OutraInformacao = OutraInformacao_0M(aluno.Subsidio_SSCGA, aluno.Numero_SSCGA, aluno.Escalao_EIniciativas, aluno.Escalao_AbonoFamilia, aluno.Tem_Computador, aluno.Tem_Internet, aluno.NIF_Aluno)

                ' ID_MatriculaMISI identifies the record. The three pieces built just above are
                ' handed to Raiz_0M, which produces the single element added to the result.
                ListaAlunos.Add(Raiz_0M(aluno.ID_MatriculaMISI, Identificacao, Matricula, OutraInformacao))
            Next
        End If

        'Se existir alguma matrícula em Educação Recorrente
        If Not ListaAlunosRecorrente Is Nothing Then
            For Each aluno In ListaAlunosRecorrente
                Dim Identificacao = Identificacao_0M(aluno.Nome_Aluno, aluno.Tipo_Identificacao, aluno.Numero_Identificacao, IIf(aluno.Data_Nascimento = "", Date.Now, aluno.Data_Nascimento), aluno.Sexo_Aluno)
                ' Here the third flag is True instead of the first. All other arguments match the
                ' professional call.
                Dim Matricula = Matricula_0M(False, False, True, aluno.FK_AnoTurma, aluno.FK_AnoTurma, aluno.PK_Matricula, aluno.PK_Turma, aluno.PK_Aluno, AnoLectivo, DataMaxima, aluno.Cod_CursoME, aluno.Aluno_PIEF)
                Dim OutraInformacao = OutraInformacao_0M(aluno.Subsidio_SSCGA, aluno.Numero_SSCGA, aluno.Escalao_EIniciativas, aluno.Escalao_AbonoFamilia, aluno.Tem_Computador, aluno.Tem_Internet, aluno.NIF_Aluno)
                ListaAlunos.Add(Raiz_0M(aluno.ID_MatriculaMISI, Identificacao, Matricula, OutraInformacao))
            Next
        End If

        ' Dados dos Cursos EFA
        ' Concatena o ano lectivo a 20-08 para formar a data de inicio do agrupamento para cursos EFA.
        If Not ListaAlunosEFA Is Nothing Then
            ' Built once per call as text, not as a Date. For example, AnoLectivo 2019 gives
            ' "20-08-2019", which is handed to Matricula_0M_EFA as the start of attendance.
            Dim DataInicioFrequenciaEFA As String = "20-08-" & AnoLectivo
            For Each aluno In ListaAlunosEFA
                Dim Identificacao = Identificacao_0M(aluno.Nome_Aluno, aluno.Tipo_Identificacao, aluno.Numero_Identificacao, IIf(aluno.Data_Nascimento = "", Date.Now, aluno.Data_Nascimento), aluno.Sexo_Aluno)
                ' EFA students skip Matricula_0M. They get neither the year or PIEF arguments nor
                ' AnoLectivo directly, only the start date string, DataMaxima and the course code.
                Dim Matricula = Matricula_0M_EFA(aluno.PK_Matricula, aluno.PK_Turma, aluno.PK_Aluno, DataMaxima, DataInicioFrequenciaEFA, aluno.Cod_CursoME)
                Dim OutraInformacao = OutraInformacao_0M(aluno.Subsidio_SSCGA, aluno.Numero_SSCGA, aluno.Escalao_EIniciativas, aluno.Escalao_AbonoFamilia, aluno.Tem_Computador, aluno.Tem_Internet, aluno.NIF_Aluno)
                ListaAlunos.Add(Raiz_0M(aluno.ID_MatriculaMISI, Identificacao, Matricula, OutraInformacao))
            Next
        End If

        'Dados dos Cursos do Dec-Lei 357
        ' Concatena o ano lectivo a 20-08 para formar a data de inicio do agrupamento para o Dec Lei 357.
        ' 2014-09-21   Foi decidido pela equipa do MISI passar a data de inicio da turma do Dec Lei 357 para que seja semelhante a dos cursos EFA. 
        For Each aluno In ListaAlunosDecLei357
            ' The same "20-08-" plus year string as for EFA, rebuilt for each student. For
            ' example, AnoLectivo 2019 gives "20-08-2019".
            Dim DataInicioFrequenciaDecLei357 As String = "20-08-" & AnoLectivo
            Dim Identificacao = Identificacao_0M(aluno.Nome_Aluno, aluno.Tipo_Identificacao, aluno.Numero_Identificacao, IIf(aluno.Data_Nascimento = "", Date.Now, aluno.Data_Nascimento), aluno.Sexo_Aluno)
            ' Receives only the enrolment key, the class key and the start string, with no student
            ' key, course code or DataMaxima.
            Dim Matricula = Matricula_0M_DecLei357(aluno.PK_Matricula, aluno.PK_Turma, DataInicioFrequenciaDecLei357)
            Dim OutraInformacao = OutraInformacao_0M(aluno.Subsidio_SSCGA, aluno.Numero_SSCGA, aluno.Escalao_EIniciativas, aluno.Escalao_AbonoFamilia, aluno.Tem_Computador, aluno.Tem_Internet, aluno.NIF_Aluno)
            ListaAlunos.Add(Raiz_0M(aluno.ID_MatriculaMISI, Identificacao, Matricula, OutraInformacao))
        Next

        ' Returns an empty list when every category list is empty.
        Return ListaAlunos

    End Function
End Class
