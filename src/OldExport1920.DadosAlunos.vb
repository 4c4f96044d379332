' Builds the per-student XML elements of a student data export, turning each enrolment in up to
' four student groups into one "Aluno" element. DadosAlunos goes through the Profissional,
' Recorrente, EFA and Dec Lei 357 lists in that order. For each student it builds an
' identification, a contact, optional father and mother blocks, a guardian block, an enrolment
' block and an extra-information block, then joins them through Raiz. The sections differ only in
' which enrolment and extra-information builders they call, in the dictionaries they pass, and in
' whether grouped classes replace the class code. Raiz_0M and Identificacao_0M are reduced
' variants without contact, parentage, nationality or naturality data.
Imports InovarServices.GLOBAL_

Imports InovarServices
Imports System.Xml.Linq
Imports InovarServices.GLOBAL_.ExportacaoMISI
Imports InovarServices.DALDTOs
Imports System.Collections.Generic
Imports InovarDal.DALIDENT
Imports InovarDal.DALGES

Partial Public Class OldExport1920


#Region "Tags"


    ''' <summary>
    ''' Returns one element per exported student, with the Profissional students first, then
    ''' Recorrente, EFA and Dec Lei 357. A list passed as Nothing is skipped. When all four lists
    ''' are Nothing or empty, the result is an empty list, not Nothing.
    ''' </summary>
    Public Function DadosAlunos(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal MomentoExportacao As Integer, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal DataMinimaMomentoExportacao As Date, ByVal DataMaxima As String, ByVal ListaAlunosEFA As List(Of DTODadosAlunoMISI), ByVal ListaAlunosProfissional As List(Of DTODadosAlunoMISI), ByVal ListaAlunosRecorrente As List(Of DTODadosAlunoMISI), ByVal ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ByVal ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ByVal ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI)), ByVal ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ByVal ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)), ByVal ListaAlunosDecLei357 As List(Of DTODadosAlunoMISI), ByVal ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)

        Dim NovoLista As List(Of XElement) = New List(Of XElement)

        'Informação global
        Dim EscolaAcores As Boolean = New Escola(IDEscola).Fk_Dre = 6

        'Profissional
        If ListaAlunosProfissional IsNot Nothing Then
            For Each item In ListaAlunosProfissional

                ' IIf evaluates both branches and returns Object. An empty Data_Nascimento falls
                ' back to the current date and time. Any other value is converted implicitly from
                ' the string to Date before Identificacao receives it.
                Dim Identificacao = Me.Identificacao(item.Nome_Aluno, item.Tipo_Identificacao, item.Numero_Identificacao, IIf(item.Data_Nascimento = "", Date.Now, item.Data_Nascimento), item.Nacionalidade_Aluno,
                                                     item.Naturalidade_Aluno, item.Sexo_Aluno)

                Dim Contacto = Me.Contacto(item.Morada_Aluno, item.Codigo_Postal, item.Cod_DistritoResidencia, item.Cod_ConcelhoResidencia, item.Cod_FreguesiaResidencia, item.Telefone_Aluno, item.Email_Aluno)

                Dim Pai As XElement = Nothing
                ' When Tem_Pai is false, Pai stays Nothing. Raiz then adds Nothing to Filiacao,
                ' which XElement.Add ignores, so no Pai element appears.
                If item.Tem_Pai Then
                    Pai = Me.Pai(item.Naturalidade_Pai, item.Nacionalidade_Pai, item.Formacao_Pai, item.Profissao_Pai, item.Emprego_Pai)
                End If

                Dim Mae As XElement = Nothing
                If item.Tem_Mae Then
                    Mae = Me.Mae(item.Naturalidade_Mae, item.Nacionalidade_Mae, item.Formacao_Mae, item.Profissao_Mae, item.Emprego_Mae)
                End If

                Dim Encarregado As XElement = Nothing
                ' Codes 1 and 2 use the short EncarregadoEducacao overload, which receives only
                ' the code. Every other code also sends the guardian's naturality, nationality,
                ' education, profession and employment.
                If item.Codigo_EE = 1 Or item.Codigo_EE = 2 Then
                    Encarregado = EncarregadoEducacao(item.Codigo_EE)
                Else
                    Encarregado = EncarregadoEducacao(item.Codigo_EE, item.Naturalidade_EE, item.Nacionalidade_EE, item.Formacao_EE, item.Profissao_EE, item.Emprego_EE)
                End If

                ' Starts from the student's own MISI class code. The grouped-class lookup below
                ' may replace it.
                Dim CodigoTurmaMISI = item.CodigoTurma_Misi

                'Turmas Agrupadas Comuns
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(item.PK_Turma) Then
                    ' The dictionary's string list holds the grouped class id at position 0, and
                    ' it is converted implicitly to Integer. Positions 1 and 2 are also read, so
                    ' each list must have at least three entries, or an index exception is thrown.
                    Dim IDTurmaAgrupada As Integer = ListaTurmaAgrupadasMISI_Prof(item.PK_Turma)(0)
                    Dim CodCurriculoAlternativoAgrupado As Integer = ListaTurmaAgrupadasMISI_Prof(item.PK_Turma)(1)
                    Dim CodCursoDGEEC = ListaTurmaAgrupadasMISI_Prof(item.PK_Turma)(2)
                    ' The code is rebuilt from the school year and the grouped class id. The flags
                    ' True, False, False follow the same pattern that marks the Profissional case
                    ' in the Matricula call below.
                    CodigoTurmaMISI = ServicoMISI.ConstroiCodigoTurmaParaMISI(AnoLectivo, IDTurmaAgrupada, True, False, False)
                End If


                ' The three leading booleans select the course type (True, False, False here). The
                ' classification and absence dictionaries are positional: Profissional data goes
                ' in the first classification slot and the first absence slot, with Nothing in the
                ' slots that the other course types use.
                Dim Matricula = Me.Matricula(True, False, False, item.FK_AnoTurma, item.FK_AnoTurma, item.PK_Matricula, item.PK_Turma, CodigoTurmaMISI, item.Codigo_Escola, item.PK_Aluno, AnoLectivo, MomentoExportacao,
                                                 DataInicio, DataFim, DataMaxima, item.Trabalhador_Estudante,
                                                 item.Escalao_ASE, item.Aluno_Deficiente, item.Despacho_502005, item.Cod_CursoME, item.Curriculo_Alternativo, ListaClassificacoesProfissional, Nothing, Nothing, ListaFaltasProfissional, Nothing, item.Aluno_PIEF, ListaTurmaAgrupadasMISI_Prof, EscolaAcores, item.reduzTurma, item.aec)

                ' Profissional and Recorrente use OutraInformacao, which also carries the
                ' EIniciativas and family-allowance levels. EFA and Dec Lei 357 use
                ' OutraInformacaoEFA, which omits both.
                Dim OutraInfo = OutraInformacao(item.Subsidio_SSCGA, item.Numero_SSCGA, item.Escalao_EIniciativas, item.Escalao_AbonoFamilia, item.Tem_Computador, item.Tem_Internet, item.NIF_Aluno)

                NovoLista.Add(Raiz(item.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, Encarregado, Matricula, OutraInfo))

            Next

        End If

        'Recorrente
        If ListaAlunosRecorrente IsNot Nothing Then
            For Each item In ListaAlunosRecorrente

                Dim Identificacao = Me.Identificacao(item.Nome_Aluno, item.Tipo_Identificacao, item.Numero_Identificacao, IIf(item.Data_Nascimento = "", Date.Now, item.Data_Nascimento), item.Nacionalidade_Aluno,
                                                     item.Naturalidade_Aluno, item.Sexo_Aluno)

                Dim Contacto = Me.Contacto(item.Morada_Aluno, item.Codigo_Postal, item.Cod_DistritoResidencia, item.Cod_ConcelhoResidencia, item.Cod_FreguesiaResidencia, item.Telefone_Aluno, item.Email_Aluno)

                Dim Pai As XElement = Nothing
                If item.Tem_Pai Then
                    Pai = Me.Pai(item.Naturalidade_Pai, item.Nacionalidade_Pai, item.Formacao_Pai, item.Profissao_Pai, item.Emprego_Pai)
                End If

                Dim Mae As XElement = Nothing
                If item.Tem_Mae Then
                    Mae = Me.Mae(item.Naturalidade_Mae, item.Nacionalidade_Mae, item.Formacao_Mae, item.Profissao_Mae, item.Emprego_Mae)
                End If

                Dim Encarregado As XElement = Nothing
                If item.Codigo_EE = 1 Or item.Codigo_EE = 2 Then
                    Encarregado = EncarregadoEducacao(item.Codigo_EE)
                Else
                    Encarregado = EncarregadoEducacao(item.Codigo_EE, item.Naturalidade_EE, item.Nacionalidade_EE, item.Formacao_EE, item.Profissao_EE, item.Emprego_EE)
                End If


                ' Unlike Profissional, the Recorrente section does not replace the class code from
                ' the grouped-class dictionary. It passes item.CodigoTurma_Misi as is and hands
                ' ListaTurmaAgrupadasMISI_Rec only to Matricula. The flags False, True, False and
                ' the absence dictionary in the second absence slot mark the Recorrente case.
                Dim Matricula = Me.Matricula(False, True, False, item.FK_AnoTurma, item.FK_AnoTurma, item.PK_Matricula, item.PK_Turma, item.CodigoTurma_Misi, item.Codigo_Escola, item.PK_Aluno, AnoLectivo, MomentoExportacao,
                                                 DataInicio, DataFim, DataMaxima, item.Trabalhador_Estudante,
                                                 item.Escalao_ASE, item.Aluno_Deficiente, item.Despacho_502005, item.Cod_CursoME, item.Curriculo_Alternativo, ListaClassificacoesRecorrente, Nothing, Nothing, Nothing, ListaFaltasRecorrente, item.Aluno_PIEF, ListaTurmaAgrupadasMISI_Rec, EscolaAcores, item.reduzTurma, item.aec)

                Dim OutraInfo = OutraInformacao(item.Subsidio_SSCGA, item.Numero_SSCGA, item.Escalao_EIniciativas, item.Escalao_AbonoFamilia, item.Tem_Computador, item.Tem_Internet, item.NIF_Aluno)

                NovoLista.Add(Raiz(item.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, Encarregado, Matricula, OutraInfo))

            Next

        End If

        'EFA
        If ListaAlunosEFA IsNot Nothing Then

            ' The level end date is built as a day-month-year string, so AnoLectivo 2020 gives
            ' "20-08-2020". It is computed once and shared by every EFA student.
            Dim DataFimNivel As String = "20-08-" & AnoLectivo

            For Each item In ListaAlunosEFA

                Dim Identificacao = Me.Identificacao(item.Nome_Aluno, item.Tipo_Identificacao, item.Numero_Identificacao, IIf(item.Data_Nascimento = "", Date.Now, item.Data_Nascimento), item.Nacionalidade_Aluno,
                                                     item.Naturalidade_Aluno, item.Sexo_Aluno)

                Dim Contacto = Me.Contacto(item.Morada_Aluno, item.Codigo_Postal, item.Cod_DistritoResidencia, item.Cod_ConcelhoResidencia, item.Cod_FreguesiaResidencia, item.Telefone_Aluno, item.Email_Aluno)

                Dim Pai As XElement = Nothing
                If item.Tem_Pai Then
                    Pai = Me.Pai(item.Naturalidade_Pai, item.Nacionalidade_Pai, item.Formacao_Pai, item.Profissao_Pai, item.Emprego_Pai)
                End If

                Dim Mae As XElement = Nothing
                If item.Tem_Mae Then
                    Mae = Me.Mae(item.Naturalidade_Mae, item.Nacionalidade_Mae, item.Formacao_Mae, item.Profissao_Mae, item.Emprego_Mae)
                End If

                Dim Encarregado As XElement = Nothing
                If item.Codigo_EE = 1 Or item.Codigo_EE = 2 Then
                    Encarregado = EncarregadoEducacao(item.Codigo_EE)
                Else
                    Encarregado = EncarregadoEducacao(item.Codigo_EE, item.Naturalidade_EE, item.Nacionalidade_EE, item.Formacao_EE, item.Profissao_EE, item.Emprego_EE)
                End If

                ' Only this builder receives DataMinimaMomentoExportacao and the per-student EFA
                ' discipline dictionary. It may return Nothing instead of an element.
                Dim Matricula = Matricula_EFA(MomentoExportacao, AnoLectivo, item.PK_Matricula, item.PK_Turma, item.CodigoTurma_Misi, item.Codigo_Escola, item.PK_Aluno, DataMaxima, DataFimNivel, DataMinimaMomentoExportacao, item.Aluno_Deficiente, ListaDisciplinasAlunosEFA, item.Escalao_ASE)

                ' A student whose EFA enrolment comes back as Nothing is left out entirely. The
                ' identification, contact and parent elements already built for that student are
                ' discarded.
                If Matricula Is Nothing Then Continue For

                Dim OutraInfo = OutraInformacaoEFA(item.Subsidio_SSCGA, item.Numero_SSCGA, item.Tem_Computador, item.Tem_Internet, item.NIF_Aluno)

                NovoLista.Add(Raiz(item.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, Encarregado, Matricula, OutraInfo))


            Next
        End If


        'Alunos Dec Lei 357
        If ListaAlunosDecLei357 IsNot Nothing Then

            ' Same end-date rule as the EFA section, for example "20-08-2020" for AnoLectivo 2020.
            Dim DataFimNivel As String = "20-08-" & AnoLectivo

            For Each item In ListaAlunosDecLei357

                Dim Identificacao = Me.Identificacao(item.Nome_Aluno, item.Tipo_Identificacao, item.Numero_Identificacao, IIf(item.Data_Nascimento = "", Date.Now, item.Data_Nascimento), item.Nacionalidade_Aluno,
                                                     item.Naturalidade_Aluno, item.Sexo_Aluno)

                Dim Contacto = Me.Contacto(item.Morada_Aluno, item.Codigo_Postal, item.Cod_DistritoResidencia, item.Cod_ConcelhoResidencia, item.Cod_FreguesiaResidencia, item.Telefone_Aluno, item.Email_Aluno)

                Dim Pai As XElement = Nothing
                If item.Tem_Pai Then
                    Pai = Me.Pai(item.Naturalidade_Pai, item.Nacionalidade_Pai, item.Formacao_Pai, item.Profissao_Pai, item.Emprego_Pai)
                End If

                Dim Mae As XElement = Nothing
                If item.Tem_Mae Then
                    Mae = Me.Mae(item.Naturalidade_Mae, item.Nacionalidade_Mae, item.Formacao_Mae, item.Profissao_Mae, item.Emprego_Mae)
                End If

                Dim Encarregado As XElement = Nothing
                ' Unlike the other three sections, Dec Lei 357 always uses the full guardian
                ' overload, even for codes 1 and 2.
                Encarregado = EncarregadoEducacao(item.Codigo_EE, item.Naturalidade_EE, item.Nacionalidade_EE, item.Formacao_EE, item.Profissao_EE, item.Emprego_EE)


                ' This result is not checked for Nothing. If it is Nothing, Raiz's Add call
                ' ignores it and the Aluno element has no enrolment child.
                Dim Matricula = Matricula_DecLei357(MomentoExportacao, item.Codigo_Escola, AnoLectivo, item.PK_Matricula, item.PK_Turma, item.CodigoTurma_Misi, DataMaxima, DataFimNivel)

                Dim OutraInfo = OutraInformacaoEFA(item.Subsidio_SSCGA, item.Numero_SSCGA, item.Tem_Computador, item.Tem_Internet, item.NIF_Aluno)

                NovoLista.Add(Raiz(item.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, Encarregado, Matricula, OutraInfo))


            Next
        End If

        ' Elements appear in the order the input lists were walked. Within each group the input
        ' order is kept, minus the EFA students skipped above.
        Return NovoLista
    End Function

    ''' <summary>
    ''' Children are always added in the same order: Identificacao, Contacto, Filiacao (Pai, Mae,
    ''' guardian), the enrolment, then the extra information. Any argument that is Nothing is
    ''' ignored by Add. The NumerAl attribute is added only when IDMatriculaMISI is not empty. In
    ''' VB, a Nothing string compares equal to "", so it also produces no attribute.
    ''' </summary>
    Public Function Raiz(ByVal IDMatriculaMISI As String, ByVal identificacao As XElement, ByVal contacto As XElement, ByVal pai As XElement, ByVal mae As XElement, ByVal encarregadoEducacao As XElement, ByVal matricula As XElement, ByVal extras As XElement) As XElement
        Dim Aluno As XElement = Nothing

        If IDMatriculaMISI = "" Then

            ' Filiacao is always created. If father, mother and guardian are all Nothing, it is
            ' still emitted as an empty element.
            Dim Filiacao As XElement = New XElement("Filiacao")
            Filiacao.Add(pai)
            Filiacao.Add(mae)
            Filiacao.Add(encarregadoEducacao)

            Aluno = New XElement("Aluno")
            Aluno.Add(identificacao)
            Aluno.Add(contacto)
            Aluno.Add(Filiacao)
            Aluno.Add(matricula)
            Aluno.Add(extras)

        Else

            Dim Filiacao As XElement = New XElement("Filiacao")
            Filiacao.Add(pai)
            Filiacao.Add(mae)
            Filiacao.Add(encarregadoEducacao)

            ' Both branches build the same children and differ only by this attribute, which
            ' carries the student's existing MISI enrolment id.
            Aluno = New XElement("Aluno", New XAttribute("NumerAl", IDMatriculaMISI))
            Aluno.Add(identificacao)
            Aluno.Add(contacto)
            Aluno.Add(Filiacao)
            Aluno.Add(matricula)
            Aluno.Add(extras)

        End If

        Return Aluno

    End Function
    ''' <summary>
    ''' Reduced form of Raiz with only the identification, enrolment and extras blocks, in that
    ''' order. NumerAl follows the same non-empty rule as in Raiz.
    ''' </summary>
    Public Function Raiz_0M(ByVal IDMatriculaMISI As String, ByVal identificacao As XElement, ByVal matricula As XElement, ByVal extras As XElement) As XElement
        Dim Aluno As XElement = Nothing

        If IDMatriculaMISI = "" Then

            Aluno = New XElement("Aluno")
            Aluno.Add(identificacao)
            Aluno.Add(matricula)
            Aluno.Add(extras)

        Else

            Aluno = New XElement("Aluno", New XAttribute("NumerAl", IDMatriculaMISI))
            Aluno.Add(identificacao)
            Aluno.Add(matricula)
            Aluno.Add(extras)

        End If

        Return Aluno

    End Function
    ''' <summary>
    ''' Builds Contacto with Residencia, then Telefone, then Email. Residencia's children are
    ''' Morada, CodigoPostal, Freguesia, Concelho and Distrito, which is the reverse of the
    ''' parameter order for the three area codes.
    ''' </summary>
    Public Function Contacto(ByVal morada As String, ByVal codigoPostalLocalidade As String, ByVal CodDistritoRes As String, ByVal CodConcelhoRes As String, ByVal CodFreguesiaRes As String, ByVal telefone As String, ByVal email As String) As XElement

        Dim TelefoneElemento As XElement = Nothing
        Dim EmailElemento As XElement = Nothing

        ' The telephone is kept only when its trimmed value passes IsNumeric and is exactly 9
        ' characters long. For example, " 912345678 " is written as "912345678". An 8-digit
        ' number, a 13-character value with a country prefix, or a blank value is written as "0",
        ' so Telefone is never empty.
        If Trim(telefone) <> "" Then
            If IsNumeric(Trim(telefone)) And Len(Trim(telefone)) = 9 Then
                TelefoneElemento = New XElement("Telefone")
                TelefoneElemento.Add(Trim(telefone))
            Else
                TelefoneElemento = New XElement("Telefone")
                TelefoneElemento.Add("0")

            End If
        Else
            TelefoneElemento = New XElement("Telefone")
            TelefoneElemento.Add("0")
        End If

        ' A blank email gives an empty Email element rather than omitting it. A non-blank email is
        ' written untrimmed.
        If Trim(email) = "" Then
            EmailElemento = New XElement("Email")

        Else
            EmailElemento = New XElement("Email")
            EmailElemento.Add(email)
        End If


        Dim ContactoElemento As XElement = New XElement("Contacto")

        Dim Residencia As XElement = New XElement("Residencia")

        Dim MoradaElemento As XElement = New XElement("Morada")
        ' Address fields are added without validation. A Nothing value is ignored by Add, so the
        ' element is written empty.
        MoradaElemento.Add(morada)
        Residencia.Add(MoradaElemento)

        Dim CodigoPostal As XElement = New XElement("CodigoPostal")
        CodigoPostal.Add(codigoPostalLocalidade)
        Residencia.Add(CodigoPostal)

        Dim Freguesia As XElement = New XElement("Freguesia")
        Freguesia.Add(CodFreguesiaRes)
        Residencia.Add(Freguesia)

        Dim Concelho As XElement = New XElement("Concelho")
        Concelho.Add(CodConcelhoRes)
        Residencia.Add(Concelho)

        Dim Distrito As XElement = New XElement("Distrito")
        Distrito.Add(CodDistritoRes)
        Residencia.Add(Distrito)

        ContactoElemento.Add(Residencia)

        ContactoElemento.Add(TelefoneElemento)
        ContactoElemento.Add(EmailElemento)

        Return ContactoElemento

    End Function
    ''' <summary>
    ''' Builds Identificacao with the children Nome, BI, DataNascimento, Nacionalidade, Naturalidade
    ''' and Sexo. Only the BI element depends on the document type.
    ''' </summary>
    Public Function Identificacao(ByVal nome As String, ByVal tipoIdentificacao As String, ByVal numeroIdentificacao As String, ByVal dataNascimento As Date, ByVal nacionalidade As String, ByVal naturalidade As String, ByVal sexo As String) As XElement

        Dim DigitosControlo As String = ""
        Dim NumeroIdentificacaoEspecifico As String = numeroIdentificacao

        ' For type "1", the control digit is computed from the number, and the number is written
        ' unchanged. For type "5", DaControloCC returns a list: its first entry becomes
        ' DigitosControlo and its last entry replaces the number that is written. For every other
        ' type, DigitosControlo keeps its initial value and the number is used as given.
        If tipoIdentificacao = "1" Then
            Dim Servico As Service = New Service
            DigitosControlo = Servico.DaDigitoBI(numeroIdentificacao).ToString
        ElseIf tipoIdentificacao = "5" Then
            Dim Servico As Service = New Service
            Dim _lista = Servico.DaControloCC(numeroIdentificacao)
            NumeroIdentificacaoEspecifico = _lista.Last
            DigitosControlo = _lista.First
        End If

        Dim IdentificacaoElemento As XElement = New XElement("Identificacao")

        Dim NomeElemento As XElement = New XElement("Nome")
        NomeElemento.Add(nome)
        IdentificacaoElemento.Add(NomeElemento)

        ' The VB XML literal always emits both the Tipo and DigitosControlo attributes, including
        ' for types that have no computed control digits.
        Dim BI As XElement = <BI Tipo=<%= tipoIdentificacao %> DigitosControlo=<%= DigitosControlo %>/>
        ' Spaces are removed from the number before it is written, whichever number was chosen
        ' above.
        BI.Add(Replace(NumeroIdentificacaoEspecifico, " ", ""))
        IdentificacaoElemento.Add(BI)

        Dim DataNascimentoElemento As XElement = New XElement("DataNascimento")
        ' The date format comes entirely from UtilXml.FormataData. When the caller substituted
        ' Date.Now, it is formatted like any other date.
        DataNascimentoElemento.Add(UtilXml.FormataData(dataNascimento))
        IdentificacaoElemento.Add(DataNascimentoElemento)

        Dim NacionalidadeElemento As XElement = New XElement("Nacionalidade")
        NacionalidadeElemento.Add(nacionalidade)
        IdentificacaoElemento.Add(NacionalidadeElemento)

        Dim NaturalidadeElemento As XElement = New XElement("Naturalidade")
        NaturalidadeElemento.Add(naturalidade)
        IdentificacaoElemento.Add(NaturalidadeElemento)

        Dim SexoElemento As XElement = New XElement("Sexo")
        SexoElemento.Add(sexo)
        IdentificacaoElemento.Add(SexoElemento)


        Return IdentificacaoElemento

    End Function
    ''' <summary>
    ''' Reduced identification with only Nome, BI, DataNascimento and Sexo. BI carries just the Tipo
    ''' attribute, with no control digits for any type, and the number is written with spaces
    ''' removed.
    ''' </summary>
    Public Function Identificacao_0M(ByVal nome As String, ByVal tipoIdentificacao As String, ByVal numeroIdentificacao As String, ByVal dataNascimento As Date, ByVal sexo As String) As XElement

        Dim Identificacao As XElement = New XElement("Identificacao")

        Dim NomeElemento As XElement = New XElement("Nome")
        NomeElemento.Add(nome)
        Identificacao.Add(NomeElemento)

        Dim BI As XElement = <BI Tipo=<%= tipoIdentificacao %>/>
        BI.Add(Replace(numeroIdentificacao, " ", ""))
        Identificacao.Add(BI)

        Dim DataNascimentoElemento As XElement = New XElement("DataNascimento")
        DataNascimentoElemento.Add(UtilXml.FormataData(dataNascimento))
        Identificacao.Add(DataNascimentoElemento)

        Dim SexoElemento As XElement = New XElement("Sexo")
        SexoElemento.Add(sexo)
        Identificacao.Add(SexoElemento)


        Return Identificacao

    End Function
    ''' <summary>
    ''' Builds the father block with five children in fixed order: Naturalidade, Nacionalidade,
    ''' FormacaoAcademica, Profissao and SituacaoEmprego. Values are added as given, so a Nothing
    ''' value leaves its element empty. DadosAlunos calls it only when Tem_Pai is true.
    ''' </summary>
    Public Function Pai(ByVal naturalidade As String, ByVal nacionalidade As String, ByVal formacaoAcademica As String, ByVal profissao As String, ByVal situacaoEmprego As String) As XElement

        Dim PaiElemento As XElement = New XElement("Pai")

        Dim NaturalidadeElemento As XElement = New XElement("Naturalidade")
        NaturalidadeElemento.Add(naturalidade)
        PaiElemento.Add(NaturalidadeElemento)

        Dim NacionalidadeElemento As XElement = New XElement("Nacionalidade")
        NacionalidadeElemento.Add(nacionalidade)
        PaiElemento.Add(NacionalidadeElemento)

        Dim FormacaoAcademicaElemento As XElement = New XElement("FormacaoAcademica")
        FormacaoAcademicaElemento.Add(formacaoAcademica)
        PaiElemento.Add(FormacaoAcademicaElemento)

        Dim ProfissaoElemento As XElement = New XElement("Profissao")
        ProfissaoElemento.Add(profissao)
        PaiElemento.Add(ProfissaoElemento)

        Dim SituacaoEmpregoElemento As XElement = New XElement("SituacaoEmprego")
        SituacaoEmpregoElemento.Add(situacaoEmprego)
        PaiElemento.Add(SituacaoEmpregoElemento)

        Return PaiElemento

    End Function

#End Region

End Class
