' Builds one XML element per student for a school's export in a given school year, from up to four
' pre-loaded student lists: professional, recurrent, EFA and DecLei357. Every student passes
' through the same steps: identification, contact, father and mother when present, guardian,
' enrolment and other information, which Raiz then joins into one element keyed by the student's
' ID_MatriculaMISI. The groups differ mainly in how the enrolment element is built and in which
' classification, absence, discipline and grouped-class dictionaries are handed to it. The result
' keeps group order first (professional, recurrent, EFA, DecLei357), then the order of each input
' list. The ServicoMISI field is used only to rebuild class codes for grouped professional
' classes.
Imports InovarDal
Imports InovarServices
Imports InovarServices.DALDTOs
Imports InovarServices.MISIDTOs
Imports System.Xml.Linq
Imports Microsoft.SqlServer.Server
Imports InovarMais.Core

Partial Public Class OldExport

    ''' <summary>
    ''' Created along with each OldExport instance, and used only by the professional branch below
    ''' to build class codes for grouped classes.
    ''' </summary>
    Private ServicoMISI As New GLOBAL_.ExportacaoMISIService

#Region "Aluno Normal"

    ''' <summary>
    ''' A list passed as Nothing skips its whole group, and an empty list adds nothing. DataInicio
    ''' and DataFim reach only the professional and recurrent enrolments, and
    ''' DataMinimaMomentoExportacao reaches only EFA. The grouped-class dictionaries are keyed by
    ''' the class PK_Turma.
    ''' </summary>
    Function DadosAlunos1920(IDEscola As Integer, AnoLectivo As Integer, MomentoExportacao As Integer, DataInicio As Date, DataFim As Date, DataMinimaMomentoExportacao As Date, DataMaxima As String, ListaAlunosEFA As List(Of DTODadosAlunoMISI), ListaAlunosProfissional As List(Of DTODadosAlunoMISI), ListaAlunosRecorrente As List(Of DTODadosAlunoMISI), ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI)), ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)), ListaAlunosDecLei357 As List(Of DTODadosAlunoMISI), ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)

        Dim ListaRetorno As New List(Of XElement)
        Dim objEscola As New InovarDal.DALIDENT.Escola(IDEscola)
        ' True only when the school's Fk_Dre is 6. It is passed to Matricula for professional and
        ' recurrent students, but not to the EFA or DecLei357 builders.
        Dim EscolaAcores As Boolean = objEscola.Fk_Dre = 6

        ' Professional students: Matricula gets the flag triple True, False, False, the
        ' professional classifications and absences, and the professional grouped-class
        ' dictionary.
        If ListaAlunosProfissional IsNot Nothing Then
            For Each aluno As DTODadosAlunoMISI In ListaAlunosProfissional
                Dim xmlIdentificacao As XElement
                ' IIf evaluates both branches and returns Object. An empty birth-date string is
                ' replaced by the current date and time, so the element never gets an empty date.
                ' The same rule is repeated in every group.
                xmlIdentificacao = Identificacao(aluno.Nome_Aluno, aluno.Tipo_Identificacao, aluno.Numero_Identificacao, IIf(aluno.Data_Nascimento = "", Date.Now, aluno.Data_Nascimento), aluno.Nacionalidade_Aluno, aluno.Naturalidade_Aluno, aluno.Sexo_Aluno)

                Dim xmlContacto As XElement
                xmlContacto = Contacto(aluno.Morada_Aluno, aluno.Codigo_Postal, aluno.Cod_DistritoResidencia, aluno.Cod_ConcelhoResidencia, aluno.Cod_FreguesiaResidencia, aluno.Telefone_Aluno, aluno.Email_Aluno)

                Dim xmlPai As XElement = Nothing
                ' When a parent is absent, Nothing is passed on to Raiz in place of that parent
                ' element.
                If aluno.Tem_Pai Then
                    xmlPai = Pai(aluno.Naturalidade_Pai, aluno.Nacionalidade_Pai, aluno.Formacao_Pai, aluno.Profissao_Pai, aluno.Emprego_Pai)
                End If

                Dim xmlMae As XElement = Nothing
                If aluno.Tem_Mae Then
                    xmlMae = Mae(aluno.Naturalidade_Mae, aluno.Nacionalidade_Mae, aluno.Formacao_Mae, aluno.Profissao_Mae, aluno.Emprego_Mae)
                End If

                Dim EEduc As Object
                ' Held as Object and handed unchanged to Raiz, which receives it in the same
                ' position for every group.
                EEduc = EncarregadoEducacao1920(aluno.Codigo_EE, aluno.Naturalidade_EE, aluno.Nacionalidade_EE, aluno.Formacao_EE, aluno.Profissao_EE, aluno.Emprego_EE, aluno.nomeEE, aluno.tipoBIEE, aluno.digitoControloBIEE, aluno.BIEE, aluno.dataNascimentoEE, aluno.sexoEE, aluno.nifEE, aluno.moradaEE, aluno.cpCompletoEE, aluno.codFreguesiaEE, aluno.codConcelhoEE, aluno.codDistritoEE, aluno.telefoneEE, aluno.emailEE)

                Dim CodTurmaMISI As String
                ' Starts from the class code stored on the student and is replaced only when the
                ' student's class appears in the grouped dictionary.
                CodTurmaMISI = aluno.CodigoTurma_Misi
                ' ListaTurmaAgrupadasMISI_Prof must not be Nothing whenever there are professional
                ' students, because ContainsKey is called on it directly.
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(aluno.PK_Turma) Then
                    ' The matching entry must hold at least three strings, since indices 0 to 2
                    ' are all read and converted. Index 0 must convert with CInt, because it
                    ' becomes the grouped class ID. For example, the entry {"512", "1", "A"} makes
                    ' the student's code the one built for class 512.
                    Dim IDTurmaAgrupada As Integer = CInt(ListaTurmaAgrupadasMISI_Prof(aluno.PK_Turma)(0))
                    Dim silaAno As Integer = CInt(ListaTurmaAgrupadasMISI_Prof(aluno.PK_Turma)(1))
                    Dim silaTur As String = CStr(ListaTurmaAgrupadasMISI_Prof(aluno.PK_Turma)(2))
                    ' Only the school year and the grouped class ID are used to build the code,
                    ' with the same True, False, False triple that Matricula receives.
                    CodTurmaMISI = ServicoMISI.ConstroiCodigoTurmaParaMISI(AnoLectivo, IDTurmaAgrupada, True, False, False)
                End If

                Dim xmlMatricula As XElement
                ' FK_AnoTurma fills two consecutive parameters. The recurrent absence slot stays
                ' Nothing so that only professional data reaches the enrolment.
                xmlMatricula = Matricula(True, False, False, aluno.FK_AnoTurma, aluno.FK_AnoTurma, aluno.PK_Matricula, aluno.PK_Turma, CodTurmaMISI, aluno.Codigo_Escola, aluno.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, aluno.Trabalhador_Estudante, aluno.Escalao_ASE, aluno.Aluno_Deficiente, aluno.Despacho_502005, aluno.Cod_CursoME, aluno.Curriculo_Alternativo, ListaClassificacoesProfissional, Nothing, Nothing, ListaFaltasProfissional, Nothing, aluno.Aluno_PIEF, ListaTurmaAgrupadasMISI_Prof, EscolaAcores, aluno.reduzTurma, aluno.aec, aluno.cei)

                Dim xmlOutraInformacao As XElement
                xmlOutraInformacao = OutraInformacao(aluno.Subsidio_SSCGA, aluno.Numero_SSCGA, aluno.Escalao_EIniciativas, aluno.Escalao_AbonoFamilia, aluno.Tem_Computador, aluno.Tem_Internet)

                ListaRetorno.Add(Raiz(aluno.ID_MatriculaMISI, xmlIdentificacao, xmlContacto, xmlPai, xmlMae, EEduc, xmlMatricula, xmlOutraInformacao))
            Next
        End If


        ' Recurrent students follow the professional steps, but keep the stored CodigoTurma_Misi
        ' with no grouped lookup. They use the triple False, True, False, and their
        ' classifications and absences fill the slots left Nothing above.
        If ListaAlunosRecorrente IsNot Nothing Then
            For Each aluno As DTODadosAlunoMISI In ListaAlunosRecorrente
                Dim xmlIdentificacao As XElement
                xmlIdentificacao = Identificacao(aluno.Nome_Aluno, aluno.Tipo_Identificacao, aluno.Numero_Identificacao, IIf(aluno.Data_Nascimento = "", Date.Now, aluno.Data_Nascimento), aluno.Nacionalidade_Aluno, aluno.Naturalidade_Aluno, aluno.Sexo_Aluno)

                Dim xmlContacto As XElement
                xmlContacto = Contacto(aluno.Morada_Aluno, aluno.Codigo_Postal, aluno.Cod_DistritoResidencia, aluno.Cod_ConcelhoResidencia, aluno.Cod_FreguesiaResidencia, aluno.Telefone_Aluno, aluno.Email_Aluno)

                Dim xmlPai As XElement = Nothing
                If aluno.Tem_Pai Then
                    xmlPai = Pai(aluno.Naturalidade_Pai, aluno.Nacionalidade_Pai, aluno.Formacao_Pai, aluno.Profissao_Pai, aluno.Emprego_Pai)
                End If

                Dim xmlMae As XElement = Nothing
                If aluno.Tem_Mae Then
                    xmlMae = Mae(aluno.Naturalidade_Mae, aluno.Nacionalidade_Mae, aluno.Formacao_Mae, aluno.Profissao_Mae, aluno.Emprego_Mae)
                End If

                Dim EEduc As Object
                EEduc = EncarregadoEducacao1920(aluno.Codigo_EE, aluno.Naturalidade_EE, aluno.Nacionalidade_EE, aluno.Formacao_EE, aluno.Profissao_EE, aluno.Emprego_EE, aluno.nomeEE, aluno.tipoBIEE, aluno.digitoControloBIEE, aluno.BIEE, aluno.dataNascimentoEE, aluno.sexoEE, aluno.nifEE, aluno.moradaEE, aluno.cpCompletoEE, aluno.codFreguesiaEE, aluno.codConcelhoEE, aluno.codDistritoEE, aluno.telefoneEE, aluno.emailEE)

                Dim xmlMatricula As XElement
                ' The recurrent grouped-class dictionary is still passed here, so any grouping for
                ' these students is left to Matricula.
                xmlMatricula = Matricula(False, True, False, aluno.FK_AnoTurma, aluno.FK_AnoTurma, aluno.PK_Matricula, aluno.PK_Turma, aluno.CodigoTurma_Misi, aluno.Codigo_Escola, aluno.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, aluno.Trabalhador_Estudante, aluno.Escalao_ASE, aluno.Aluno_Deficiente, aluno.Despacho_502005, aluno.Cod_CursoME, aluno.Curriculo_Alternativo, ListaClassificacoesRecorrente, Nothing, Nothing, Nothing, ListaFaltasRecorrente, aluno.Aluno_PIEF, ListaTurmaAgrupadasMISI_Rec, EscolaAcores, aluno.reduzTurma, aluno.aec, aluno.cei)

                Dim xmlOutraInformacao As XElement
                xmlOutraInformacao = OutraInformacao(aluno.Subsidio_SSCGA, aluno.Numero_SSCGA, aluno.Escalao_EIniciativas, aluno.Escalao_AbonoFamilia, aluno.Tem_Computador, aluno.Tem_Internet)

                ListaRetorno.Add(Raiz(aluno.ID_MatriculaMISI, xmlIdentificacao, xmlContacto, xmlPai, xmlMae, EEduc, xmlMatricula, xmlOutraInformacao))
            Next
        End If

        ' EFA students: the enrolment comes from Matricula_EFA together with the EFA discipline
        ' dictionary, and a missing enrolment drops the student.
        If ListaAlunosEFA IsNot Nothing Then

            ' Built once per group as text, for example AnoLectivo 2020 gives "20-08-2020". It is
            ' passed as a string, not a Date.
            Dim dataFimDate As String = "20-08-" & AnoLectivo

            For Each aluno As DTODadosAlunoMISI In ListaAlunosEFA
                Dim xmlIdentificacao As XElement
                xmlIdentificacao = Identificacao(aluno.Nome_Aluno, aluno.Tipo_Identificacao, aluno.Numero_Identificacao, IIf(aluno.Data_Nascimento = "", Date.Now, aluno.Data_Nascimento), aluno.Nacionalidade_Aluno, aluno.Naturalidade_Aluno, aluno.Sexo_Aluno)

                Dim xmlContacto As XElement
                xmlContacto = Contacto(aluno.Morada_Aluno, aluno.Codigo_Postal, aluno.Cod_DistritoResidencia, aluno.Cod_ConcelhoResidencia, aluno.Cod_FreguesiaResidencia, aluno.Telefone_Aluno, aluno.Email_Aluno)

                Dim xmlPai As XElement = Nothing
                If aluno.Tem_Pai Then
                    xmlPai = Pai(aluno.Naturalidade_Pai, aluno.Nacionalidade_Pai, aluno.Formacao_Pai, aluno.Profissao_Pai, aluno.Emprego_Pai)
                End If

                Dim xmlMae As XElement = Nothing
                If aluno.Tem_Mae Then
                    xmlMae = Mae(aluno.Naturalidade_Mae, aluno.Nacionalidade_Mae, aluno.Formacao_Mae, aluno.Profissao_Mae, aluno.Emprego_Mae)
                End If

                Dim EEduc As Object
                EEduc = EncarregadoEducacao1920(aluno.Codigo_EE, aluno.Naturalidade_EE, aluno.Nacionalidade_EE, aluno.Formacao_EE, aluno.Profissao_EE, aluno.Emprego_EE, aluno.nomeEE, aluno.tipoBIEE, aluno.digitoControloBIEE, aluno.BIEE, aluno.dataNascimentoEE, aluno.sexoEE, aluno.nifEE, aluno.moradaEE, aluno.cpCompletoEE, aluno.codFreguesiaEE, aluno.codConcelhoEE, aluno.codDistritoEE, aluno.telefoneEE, aluno.emailEE)

                Dim xmlMatricula As XElement
                ' DataInicio and DataFim are not passed here; the window is given by
                ' DataMinimaMomentoExportacao, DataMaxima and the fixed end string.
                xmlMatricula = Matricula_EFA(MomentoExportacao, AnoLectivo, aluno.PK_Matricula, aluno.PK_Turma, aluno.CodigoTurma_Misi, aluno.Codigo_Escola, aluno.PK_Aluno, DataMaxima, dataFimDate, DataMinimaMomentoExportacao, aluno.Aluno_Deficiente, ListaDisciplinasAlunosEFA)

                ' This is the only group that filters students: when Matricula_EFA returns
                ' Nothing, the identification, contact and guardian elements already built for
                ' that student are discarded and no entry is added.
                If xmlMatricula IsNot Nothing Then

                    Dim xmlOutraInformacao As XElement
                    ' The EFA variant takes only the subsidy, computer and internet fields, so the
                    ' ASE and family-allowance brackets are left out.
                    xmlOutraInformacao = OutraInformacaoEFA(aluno.Subsidio_SSCGA, aluno.Numero_SSCGA, aluno.Tem_Computador, aluno.Tem_Internet)

                    ListaRetorno.Add(Raiz(aluno.ID_MatriculaMISI, xmlIdentificacao, xmlContacto, xmlPai, xmlMae, EEduc, xmlMatricula, xmlOutraInformacao))
                End If
            Next
        End If

        ' DecLei357 students reuse the EFA end-date string and the EFA other-information builder,
        ' with a shorter enrolment builder.
        If ListaAlunosDecLei357 IsNot Nothing Then

            Dim dataFimDate As String = "20-08-" & AnoLectivo

            For Each aluno As DTODadosAlunoMISI In ListaAlunosDecLei357
                Dim xmlIdentificacao As XElement
                xmlIdentificacao = Identificacao(aluno.Nome_Aluno, aluno.Tipo_Identificacao, aluno.Numero_Identificacao, IIf(aluno.Data_Nascimento = "", Date.Now, aluno.Data_Nascimento), aluno.Nacionalidade_Aluno, aluno.Naturalidade_Aluno, aluno.Sexo_Aluno)

                Dim xmlContacto As XElement
                xmlContacto = Contacto(aluno.Morada_Aluno, aluno.Codigo_Postal, aluno.Cod_DistritoResidencia, aluno.Cod_ConcelhoResidencia, aluno.Cod_FreguesiaResidencia, aluno.Telefone_Aluno, aluno.Email_Aluno)

                Dim xmlPai As XElement = Nothing
                If aluno.Tem_Pai Then
                    xmlPai = Pai(aluno.Naturalidade_Pai, aluno.Nacionalidade_Pai, aluno.Formacao_Pai, aluno.Profissao_Pai, aluno.Emprego_Pai)
                End If

                Dim xmlMae As XElement = Nothing
                If aluno.Tem_Mae Then
                    xmlMae = Mae(aluno.Naturalidade_Mae, aluno.Nacionalidade_Mae, aluno.Formacao_Mae, aluno.Profissao_Mae, aluno.Emprego_Mae)
                End If

                Dim EEduc As Object
                EEduc = EncarregadoEducacao1920(aluno.Codigo_EE, aluno.Naturalidade_EE, aluno.Nacionalidade_EE, aluno.Formacao_EE, aluno.Profissao_EE, aluno.Emprego_EE, aluno.nomeEE, aluno.tipoBIEE, aluno.digitoControloBIEE, aluno.BIEE, aluno.dataNascimentoEE, aluno.sexoEE, aluno.nifEE, aluno.moradaEE, aluno.cpCompletoEE, aluno.codFreguesiaEE, aluno.codConcelhoEE, aluno.codDistritoEE, aluno.telefoneEE, aluno.emailEE)

                Dim xmlMatricula As XElement
                ' This call receives no dates beyond DataMaxima and the fixed end string, and no
                ' classification, absence or discipline data.
                xmlMatricula = Matricula_DecLei357(MomentoExportacao, aluno.Codigo_Escola, AnoLectivo, aluno.PK_Matricula, aluno.PK_Turma, aluno.CodigoTurma_Misi, DataMaxima, dataFimDate)

                Dim xmlOutraInformacao As XElement
                xmlOutraInformacao = OutraInformacaoEFA(aluno.Subsidio_SSCGA, aluno.Numero_SSCGA, aluno.Tem_Computador, aluno.Tem_Internet)

                ' There is no Nothing check here, unlike the EFA group, so each student is added
                ' whatever Matricula_DecLei357 returns.
                ListaRetorno.Add(Raiz(aluno.ID_MatriculaMISI, xmlIdentificacao, xmlContacto, xmlPai, xmlMae, EEduc, xmlMatricula, xmlOutraInformacao))
            Next
        End If

        ' Never Nothing; the list is empty when all four lists are Nothing or empty, or when every
        ' EFA student was dropped.
        Return ListaRetorno

    End Function

#End Region

End Class
