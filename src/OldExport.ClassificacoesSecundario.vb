' Builds the XML fragments for a student data export. Three functions produce one evaluation block
' of per-discipline grades and absences: one per term (P1 to P3), one for the final grade (FN) and
' one for the exam (EX). Each of them returns a list that holds either no element or exactly one
' AvaliacaoDesc element. The OutraInformacao variants build the optional social-support block.
' DadosAlunos_0M runs through four student lists and, for each student, passes the results of
' Identificacao_0M, a Matricula_0M variant and OutraInformacao_0M to Raiz_0M, collecting one root
' element per student in list order.
Imports InovarDal
Imports InovarcomSQLServer
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports SubSonic
Imports System.Xml.Linq
Imports InovarServices
Imports InovarServices.EnsinoSecundario
Imports InovarServices.UtilXml
Imports InovarServices.DALDTOs

Partial Public Class OldExport

    ''' <summary>
    ''' Term evaluation. TipoAval selects which term's absences are summed. A discipline is included
    ''' only when Mostra_Disciplina is True and its code is neither blank nor "0". The returned list
    ''' is empty when no discipline qualifies.
    ''' </summary>
    Public Function ClassificacoesSecundario(ByVal TipoAval As String, ByVal IDTurma As Integer, ByVal IDMatricula As Integer, ByVal ListaClassificacoes As List(Of InovarServices.DALDTOs.DTOClassificacoesMISI),
                                                ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)

        'Ensino Secundário Regular
        Dim ListaClassifs As New List(Of XElement)
        Dim Classificacoes As New List(Of XElement)

        ' Any TipoAval other than P1, P2 or P3 leaves this at 0, so only absence records whose
        ' Periodo_Lectivo is 0 are summed.
        Dim PeriodoLectivo As Integer = 0

        Select Case TipoAval
            Case "P1"
                PeriodoLectivo = 1
            Case "P2"
                PeriodoLectivo = 2
            Case "P3"
                PeriodoLectivo = 3
        End Select

        ' Becomes True as soon as one discipline passes the filter, and decides whether the
        ' AvaliacaoDesc wrapper is emitted.
        Dim TemClassificacao As Boolean = False
        Dim ClassifNode As XElement


        For Each ClassifDisciplina In ListaClassificacoes

            ' Both code checks use the non-short-circuit And, so they are always both evaluated;
            ' Trim is applied only to the blank check, so a code of " 0" still passes.
            If ClassifDisciplina.Mostra_Disciplina = True AndAlso ((Trim(ClassifDisciplina.CodMISI_Disc) <> "" And ClassifDisciplina.CodMISI_Disc <> "0")) Then

                TemClassificacao = True

                Dim DisciplinaNode As XElement = Nothing
                Dim AverbamentoNode As XElement = Nothing
                ' The Parametro attribute is written only when Parametro_Disciplina is not blank
                ' after trimming; otherwise the Disciplina element has the code alone.
                If Trim(ClassifDisciplina.Parametro_Disciplina) <> "" Then
                    DisciplinaNode = <Disciplina Parametro=<%= ClassifDisciplina.Parametro_Disciplina %>><%= ClassifDisciplina.CodMISI_Disc %></Disciplina>
                Else
                    DisciplinaNode = <Disciplina><%= ClassifDisciplina.CodMISI_Disc %></Disciplina>
                End If
                ' An Averbamento element is produced only for a nonzero FK_Alinea, with the text
                ' cut to its first 255 characters; when it stays Nothing, embedding it below adds
                ' nothing to the XML.
                If ClassifDisciplina.FK_Alinea <> 0 Then
                    AverbamentoNode = <Averbamento><%= Mid(ClassifDisciplina.Alinea_Disciplina, 1, 255) %></Averbamento>
                End If
                Dim FaltasJust As Integer = 0
                Dim FaltasInjust As Integer = 0

                ' Absences are keyed by IDMatricula and summed over every record that matches the
                ' class, the curricular matrix and the selected term. For example, two matching P2
                ' records with 3 and 4 justified absences give FaltasJust = 7. A student with no
                ' dictionary entry gets 0 and 0.
                If ListaFaltas.ContainsKey(IDMatricula) Then
                    For Each FaltaDisciplina In ListaFaltas(IDMatricula)
                        If FaltaDisciplina.FK_Turma = IDTurma And FaltaDisciplina.FK_MatrizCurricular = ClassifDisciplina.FK_MatrizCurricular And FaltaDisciplina.Periodo_Lectivo = PeriodoLectivo Then
                            FaltasJust += FaltaDisciplina.Faltas_Justificadas
                            FaltasInjust += FaltaDisciplina.Faltas_Injustificadas
                        End If
                    Next
                End If

                ' A grade of exactly "0" is written as empty, other grades are cut to 32
                ' characters, and each absence total is capped at 300, so 412 injustified absences
                ' are written as 300.
                ClassifNode = <Classificacoes><%= DisciplinaNode %>
                                  <Classificacao><%= Mid(If(ClassifDisciplina.Nota_Disciplina = "0", "", ClassifDisciplina.Nota_Disciplina), 1, 32) %></Classificacao>
                                  <%= AverbamentoNode %>
                                  <FaltasJustificadas><%= IIf(FaltasJust > 300, 300, FaltasJust) %></FaltasJustificadas>
                                  <FaltasInjustificadas><%= IIf(FaltasInjust > 300, 300, FaltasInjust) %></FaltasInjustificadas>
                              </Classificacoes>

                Classificacoes.Add(ClassifNode)

            End If
        Next

        If TemClassificacao = True Then
            ' The TipoAval code comes first, followed by every Classificacoes node in the order of
            ' ListaClassificacoes.
            Dim ClassNode As XElement = <AvaliacaoDesc>
                                            <TipoAval><%= TipoAval %></TipoAval><%= Classificacoes %>
                                        </AvaliacaoDesc>
            ListaClassifs.Add(ClassNode)
        End If

        Return ListaClassifs

    End Function
    ''' <summary>
    ''' Final-grade evaluation, with TipoAval fixed to "FN". Unlike the term version, there is no
    ''' Mostra_Disciplina check, and the grade comes from NotaFinal_Disciplina. No Averbamento
    ''' element is produced, because AverbamentoNode is never assigned here.
    ''' </summary>
    Public Function ClassificacoesSecundario_FN(ByVal IDTurma As Integer, ByVal IDMatricula As Integer, ByVal IDAluno As Integer,
                                                ByVal ListaClassificacoes As List(Of InovarServices.DALDTOs.DTOClassificacoesMISI),
                                                ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)

        'Ensino Secundário Regular
        Dim ListaClassifs As New List(Of XElement)
        Dim Classificacoes As New List(Of XElement)
        Dim TipoAval As String = "FN"

        Dim SecundarioService As New MISIService
        Dim TemClassificacao As Boolean = False
        Dim ClassifNode As XElement


        For Each ClassifDisciplina In ListaClassificacoes

            If (Trim(ClassifDisciplina.CodMISI_Disc) <> "" And ClassifDisciplina.CodMISI_Disc <> "0") Then

                TemClassificacao = True

                Dim DisciplinaNode As XElement = Nothing
                Dim AverbamentoNode As XElement = Nothing
                If Trim(ClassifDisciplina.Parametro_Disciplina) <> "" Then
                    DisciplinaNode = <Disciplina Parametro=<%= ClassifDisciplina.Parametro_Disciplina %>><%= ClassifDisciplina.CodMISI_Disc %></Disciplina>
                Else
                    DisciplinaNode = <Disciplina><%= ClassifDisciplina.CodMISI_Disc %></Disciplina>
                End If
                Dim NotaDisc As String = ClassifDisciplina.NotaFinal_Disciplina
                Dim FaltasJust As Integer = 0
                Dim FaltasInjust As Integer = 0

                If ListaFaltas.ContainsKey(IDMatricula) Then
                    For Each FaltaDisciplina In ListaFaltas(IDMatricula)
                        ' Periodo_Lectivo <= 3 adds up every term for the class and matrix, so
                        ' terms 1, 2 and 3 with 2, 1 and 0 injustified absences give 3 before the
                        ' 300 cap.
                        If FaltaDisciplina.FK_Turma = IDTurma And FaltaDisciplina.FK_MatrizCurricular = ClassifDisciplina.FK_MatrizCurricular And FaltaDisciplina.Periodo_Lectivo <= 3 Then
                            FaltasJust += FaltaDisciplina.Faltas_Justificadas
                            FaltasInjust += FaltaDisciplina.Faltas_Injustificadas
                        End If
                    Next
                End If

                ' Same output shape as the term version: a "0" grade becomes empty, the grade is
                ' cut to 32 characters and the absences are capped at 300.
                ClassifNode = <Classificacoes><%= DisciplinaNode %>
                                  <Classificacao><%= Mid(If(NotaDisc = "0", "", NotaDisc), 1, 32) %></Classificacao>
                                  <%= AverbamentoNode %>
                                  <FaltasJustificadas><%= IIf(FaltasJust > 300, 300, FaltasJust) %></FaltasJustificadas>
                                  <FaltasInjustificadas><%= IIf(FaltasInjust > 300, 300, FaltasInjust) %></FaltasInjustificadas>
                              </Classificacoes>

                Classificacoes.Add(ClassifNode)
            End If
        Next

        If TemClassificacao = True Then
            Dim ClassNode As XElement = <AvaliacaoDesc>
                                            <TipoAval><%= TipoAval %></TipoAval><%= Classificacoes %>
                                        </AvaliacaoDesc>

            ListaClassifs.Add(ClassNode)
        End If

        Return ListaClassifs

    End Function

    ''' <summary>
    ''' Exam evaluation, with TipoAval fixed to "EX". Disciplines are filtered only on their code,
    ''' no absences are computed, and both absence elements are written as the literal 0.
    ''' </summary>
    Public Function ClassificacoesSecundario_EX(ByVal IDTurma As Integer, ByVal ListaClassificacoes As List(Of InovarServices.DALDTOs.DTOClassificacoesMISI),
                                                ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)

        'Ensino Secundário Regular
        Dim ListaClassifs As New List(Of XElement)
        Dim Classificacoes As New List(Of XElement)
        Dim TipoAval As String = "EX"

        Dim SecundarioService As New MISIService
        Dim TemClassificacao As Boolean = False
        Dim ClassifNode As XElement

        For Each ClassifDisciplina In ListaClassificacoes

            If (Trim(ClassifDisciplina.CodMISI_Disc) <> "" And ClassifDisciplina.CodMISI_Disc <> "0") Then
                Dim NotaExame As String = ""

                ' Exam grades that equal "-2", "-1", "" or "0" exactly leave NotaExame empty; any
                ' other value is kept, up to its first 32 characters.
                If Not {"-2", "-1", "", "0"}.Contains(ClassifDisciplina.Nota_Exame) Then
                    NotaExame = Mid(ClassifDisciplina.Nota_Exame, 1, 32)
                End If

                TemClassificacao = True

                Dim DisciplinaNode As XElement = Nothing
                Dim AverbamentoNode As XElement = Nothing
                If Trim(ClassifDisciplina.Parametro_Disciplina) <> "" Then
                    DisciplinaNode = <Disciplina Parametro=<%= ClassifDisciplina.Parametro_Disciplina %>><%= ClassifDisciplina.CodMISI_Disc %></Disciplina>
                Else
                    DisciplinaNode = <Disciplina><%= ClassifDisciplina.CodMISI_Disc %></Disciplina>
                End If

                ClassifNode = <Classificacoes><%= DisciplinaNode %>
                                  <Classificacao><%= If(NotaExame = "0", "", NotaExame) %></Classificacao><%= AverbamentoNode %>
                                  <FaltasJustificadas>0</FaltasJustificadas>
                                  <FaltasInjustificadas>0</FaltasInjustificadas>
                              </Classificacoes>

                Classificacoes.Add(ClassifNode)
            End If
        Next

        If TemClassificacao = True Then
            Dim ClassNode As XElement = <AvaliacaoDesc>
                                            <TipoAval><%= TipoAval %></TipoAval><%= Classificacoes %>
                                        </AvaliacaoDesc>
            ListaClassifs.Add(ClassNode)
        End If

        Return ListaClassifs

    End Function

    ''' <summary>
    ''' Builds the full OutraInformacao block. Computador and Internet are always present, converted
    ''' by UtilXml.ConvertBooleanParaTexto. An identification number is added only for
    ''' SubsidioEntidade 2 (as NISS) or 3 (as NCGA); any other value adds neither.
    ''' </summary>
    Public Function OutraInformacao(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String,
                                    ByVal EscalaoEIniciativas As Integer,
                                    ByVal EscalaoAbono As Integer, ByVal TemComputador As Boolean, ByVal TemInternet As Boolean) As XElement
        Dim SSNode, CGANode, PDENode As XElement
        Dim EscalaoNode As XElement
        SSNode = Nothing : CGANode = Nothing : PDENode = Nothing : EscalaoNode = Nothing

        Select Case SubsidioEntidade
            Case 2
                ' The number is passed through ColocaZerosAEsquerda with a length of 11 before it
                ' is written.
                SSNode = <NISS><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>
            Case 3
                CGANode = <NCGA><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>

        End Select

        ' An abono escalão of 0 is treated as absent and produces no EscalaoAbonoFamilia element.
        If EscalaoAbono <> 0 Then
            EscalaoNode = <EscalaoAbonoFamilia><%= EscalaoAbono %></EscalaoAbonoFamilia>
        End If

        ' Children appear in a fixed order: Computador, Internet, NISS or NCGA, then
        ' EscalaoAbonoFamilia. Nodes left as Nothing contribute no element.
        Dim DadoNode As XElement = <OutraInformacao>
                                       <Computador><%= UtilXml.ConvertBooleanParaTexto(TemComputador) %></Computador>
                                       <Internet><%= UtilXml.ConvertBooleanParaTexto(TemInternet) %></Internet>
                                       <%= SSNode %>
                                       <%= CGANode %>
                                       <%= PDENode %>
                                       <%= EscalaoNode %>
                                   </OutraInformacao>

        Return DadoNode

    End Function

    ''' <summary>
    ''' Same NISS, NCGA and escalão rules as OutraInformacao, but TemComputador and TemInternet are
    ''' accepted without being written. The block therefore holds only the optional elements and is
    ''' empty when none apply.
    ''' </summary>
    Public Function OutraInformacao_0M(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String,
                                    ByVal EscalaoEIniciativas As Integer,
                                    ByVal EscalaoAbono As Integer,
                                    ByVal TemComputador As Boolean, ByVal TemInternet As Boolean) As XElement
        Dim SSNode, CGANode, PDENode As XElement
        Dim EscalaoNode As XElement
        SSNode = Nothing : CGANode = Nothing : PDENode = Nothing : EscalaoNode = Nothing

        Select Case SubsidioEntidade
            Case 2
                SSNode = <NISS><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>
            Case 3
                CGANode = <NCGA><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>

        End Select

        If EscalaoAbono <> 0 Then
            EscalaoNode = <EscalaoAbonoFamilia><%= EscalaoAbono %></EscalaoAbonoFamilia>
        End If

        Dim DadoNode As XElement = <OutraInformacao>
                                       <%= SSNode %>
                                       <%= CGANode %>
                                       <%= EscalaoNode %>
                                   </OutraInformacao>

        Return DadoNode

    End Function

    ''' <summary>
    ''' Variant with Computador, Internet and the NISS or NCGA number, but no escalão element.
    ''' </summary>
    Public Function OutraInformacaoEFA(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String, ByVal TemComputador As Boolean, ByVal TemInternet As Boolean) As XElement
        Dim SSNode, CGANode As XElement
        SSNode = Nothing : CGANode = Nothing

        Select Case SubsidioEntidade
            Case 2
                SSNode = <NISS><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>
            Case 3
                CGANode = <NCGA><%= ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>

        End Select


        Dim DadoNode As XElement = <OutraInformacao>
                                       <Computador><%= UtilXml.ConvertBooleanParaTexto(TemComputador) %></Computador>
                                       <Internet><%= UtilXml.ConvertBooleanParaTexto(TemInternet) %></Internet>
                                       <%= SSNode %>
                                       <%= CGANode %>
                                   </OutraInformacao>

        Return DadoNode

    End Function

    ''' <summary>
    ''' Appends one root element per student, in this order: Profissional, Recorrente, EFA, then
    ''' DecLei357. The first three lists are skipped when they are Nothing. ListaAlunosDecLei357 is
    ''' iterated without that check, so callers must pass at least an empty list.
    ''' </summary>
    Public Function DadosAlunos_0M(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal DataMaxima As String,
                          ByVal ListaAlunosProfissional As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI),
                          ByVal ListaAlunosRecorrente As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI),
                          ByVal ListaAlunosEFA As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI),
                           ByVal ListaAlunosDecLei357 As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI)) As List(Of XElement)

        Dim ListaDadosAlunos As New List(Of XElement)

        'Profissional
        If ListaAlunosProfissional IsNot Nothing Then
            For Each DadoAluno In ListaAlunosProfissional
                ' An empty Data_Nascimento is replaced by the current date; any other text is
                ' converted by CDate, which reads it according to the current culture and throws
                ' if it is not a valid date.
                Dim Ident As XElement = Identificacao_0M(DadoAluno.Nome_Aluno, CStr(DadoAluno.Tipo_Identificacao), DadoAluno.Numero_Identificacao, CDate(IIf(DadoAluno.Data_Nascimento = "", Date.Now, DadoAluno.Data_Nascimento)), DadoAluno.Sexo_Aluno)
                ' Professional students pass the flags True, False, False, and FK_AnoTurma is
                ' given for both year arguments.
                Dim Matr As XElement = Matricula_0M(True, False, False, DadoAluno.FK_AnoTurma, DadoAluno.FK_AnoTurma, DadoAluno.PK_Matricula, DadoAluno.PK_Turma, DadoAluno.PK_Aluno, AnoLectivo, DataMaxima, DadoAluno.Cod_CursoME, DadoAluno.Aluno_PIEF)
                Dim OutInfo As XElement = OutraInformacao_0M(DadoAluno.Subsidio_SSCGA, DadoAluno.Numero_SSCGA, DadoAluno.Escalao_EIniciativas, DadoAluno.Escalao_AbonoFamilia, DadoAluno.Tem_Computador, DadoAluno.Tem_Internet)

                ' Raiz_0M combines the three parts under the student's ID_MatriculaMISI.
                ListaDadosAlunos.Add(Raiz_0M(DadoAluno.ID_MatriculaMISI, Ident, Matr, OutInfo))
            Next
        End If

        'Recorrente
        If ListaAlunosRecorrente IsNot Nothing Then
            For Each DadoAluno In ListaAlunosRecorrente
                Dim Ident As XElement = Identificacao_0M(DadoAluno.Nome_Aluno, CStr(DadoAluno.Tipo_Identificacao), DadoAluno.Numero_Identificacao, CDate(IIf(DadoAluno.Data_Nascimento = "", Date.Now, DadoAluno.Data_Nascimento)), DadoAluno.Sexo_Aluno)

                ' Recurrent-education students differ from professional ones only in the flags
                ' passed: False, False, True.
                Dim Matr As XElement = Matricula_0M(False, False, True, DadoAluno.FK_AnoTurma, DadoAluno.FK_AnoTurma, DadoAluno.PK_Matricula, DadoAluno.PK_Turma, DadoAluno.PK_Aluno, AnoLectivo, DataMaxima, DadoAluno.Cod_CursoME, DadoAluno.Aluno_PIEF)
                Dim OutInfo As XElement = OutraInformacao_0M(DadoAluno.Subsidio_SSCGA, DadoAluno.Numero_SSCGA, DadoAluno.Escalao_EIniciativas, DadoAluno.Escalao_AbonoFamilia, DadoAluno.Tem_Computador, DadoAluno.Tem_Internet)
                ListaDadosAlunos.Add(Raiz_0M(DadoAluno.ID_MatriculaMISI, Ident, Matr, OutInfo))

            Next
        End If

        'EFA
        If ListaAlunosEFA IsNot Nothing Then

            ' The reference date is built once for all EFA students as text; for example,
            ' AnoLectivo 2023 gives "20-08-2023".
            Dim DataReferencEFA As String = "20-08-" & AnoLectivo

            For Each DadoAluno In ListaAlunosEFA
                Dim Ident As XElement = Identificacao_0M(DadoAluno.Nome_Aluno, CStr(DadoAluno.Tipo_Identificacao), DadoAluno.Numero_Identificacao, CDate(IIf(DadoAluno.Data_Nascimento = "", Date.Now, DadoAluno.Data_Nascimento)), DadoAluno.Sexo_Aluno)

                ' EFA enrolments use Matricula_0M_EFA, which receives the reference date but not
                ' the year or flag arguments that Matricula_0M takes.
                Dim Matr As XElement = Matricula_0M_EFA(DadoAluno.PK_Matricula, DadoAluno.PK_Turma, DadoAluno.PK_Aluno, DataMaxima, DataReferencEFA, DadoAluno.Cod_CursoME)

                Dim OutInfo As XElement = OutraInformacao_0M(DadoAluno.Subsidio_SSCGA, DadoAluno.Numero_SSCGA, DadoAluno.Escalao_EIniciativas, DadoAluno.Escalao_AbonoFamilia, DadoAluno.Tem_Computador, DadoAluno.Tem_Internet)

                ListaDadosAlunos.Add(Raiz_0M(DadoAluno.ID_MatriculaMISI, Ident, Matr, OutInfo))

            Next
        End If


        'Dec_Lei_357 - Estrangeiras em Portugal
        For Each DadoAluno In ListaAlunosDecLei357

            ' Built inside the loop, but it produces the same "20-08-" plus AnoLectivo text for
            ' every student.
            Dim DataReferencDecLei2017 As String = "20-08-" & AnoLectivo

            Dim Ident As XElement = Identificacao_0M(DadoAluno.Nome_Aluno, CStr(DadoAluno.Tipo_Identificacao), DadoAluno.Numero_Identificacao, CDate(IIf(DadoAluno.Data_Nascimento = "", Date.Now, DadoAluno.Data_Nascimento)), DadoAluno.Sexo_Aluno)

            ' Matricula_0M_DecLei357 receives only the enrolment key, the class key and the
            ' reference date.
            Dim Matr As XElement = Matricula_0M_DecLei357(DadoAluno.PK_Matricula, DadoAluno.PK_Turma, DataReferencDecLei2017)
            Dim OutInfo As XElement = OutraInformacao_0M(DadoAluno.Subsidio_SSCGA, DadoAluno.Numero_SSCGA, DadoAluno.Escalao_EIniciativas, DadoAluno.Escalao_AbonoFamilia, DadoAluno.Tem_Computador, DadoAluno.Tem_Internet)

            ListaDadosAlunos.Add(Raiz_0M(DadoAluno.ID_MatriculaMISI, Ident, Matr, OutInfo))

        Next

        Return ListaDadosAlunos

    End Function

End Class
