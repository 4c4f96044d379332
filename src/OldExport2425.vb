' Turns three lists of student records (professional, recurrent and decree-law enrolments) into
' one XML element per student for the MISI export of a school year. For every student, the same
' helper builders produce identification, contact, parent, guardian, enrolment and
' other-information elements, which Raiz joins under the student's ID_MatriculaMISI. Professional
' and recurrent students share the Matricula builder and differ by three leading flags and by
' which dictionaries fill which slots. Decree-law students go through Matricula_DecLei357 and
' OutraInformacaoEFA instead. Professional students in grouped classes get their class code
' rebuilt by ExportacaoMISIService.
Imports InovarDAL
Imports Inovar.MOD_MISI
Imports Inovar
Imports InovarServices.GLOBAL_
Imports InovarServices
Imports System.Xml

Partial Public Class OldExport2425


    ''' <summary>
    ''' Held per instance of the class; in the shown code it is only called to rebuild the class
    ''' code of professional students whose class appears in the grouped-class dictionary.
    ''' </summary>
    Private ServicoMISI As New GLOBAL_.ExportacaoMISIService()

    ''' <summary>
    ''' 16/02/2021
    '''     Construtor de string XML para fazer exportação ao 2020-2021
    ''' Exportação para o ano letivo de 2020/2021 de acordo com o modelo do ano letivo tendo em atenção os 4 momentos de exportação
    ''' </summary>
    ''' <param name="IDEscola"></param>
    ''' <param name="AnoLectivo"></param>
    ''' <param name="MomentoExportacao"></param>
    ''' <param name="DataInicio"></param>
    ''' <param name="DataFim"></param>
    ''' <param name="ListaAlunosProfissional"></param>
    ''' <param name="ListaAlunosRecorrente"></param>
    ''' <param name="ListaClassificacoesProfissional"></param>
    ''' <param name="ListaClassificacoesRecorrente"></param>
    ''' <param name="ListaDisciplinasAlunosEFA"></param>
    ''' <param name="ListaFaltasProfissional"></param>
    ''' <param name="ListaFaltasRecorrente"></param>
    ''' <returns></returns>
    Public Function DadosAlunos2021(IDEscola As Integer, AnoLectivo As Integer, MomentoExportacao As Integer, DataInicio As Date, DataFim As Date,
                                    DataMinimaMomentoExportacao As Date, DataMaxima As String,
                                    ListaAlunosProfissional As List(Of DALDTOs.DTODadosAlunoMISI),
                                    ListaAlunosRecorrente As List(Of DALDTOs.DTODadosAlunoMISI),
                                    ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of DALDTOs.DTOClassificacoesMISI)),
                                    ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of DALDTOs.DTOClassificacoesMISI)),
                                    ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DALDTOs.DTODisciplinaProfessorTurmaMISI)),
                                    ListaFaltasProfissional As Dictionary(Of Integer, List(Of DALDTOs.DTOFaltasMISI)),
                                    ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DALDTOs.DTOFaltasMISI)),
                                    ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)),
                                    ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)),
                                    ListaAlunosDecLei357 As List(Of DALDTOs.DTODadosAlunoMISI),
                                    ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)

        ' Results accumulate in the order professional, recurrent, decree-law, one element per
        ' student, so a null list contributes nothing and an empty list is returned when all three
        ' are null. The school flag below is true only when the school's Fk_Dre equals 6, and it
        ' is looked up once per call, not once per student.
        Dim ListaRetorno As New List(Of XElement)
        ' Colocação para temporário de escolas da DRE 20240816
        Dim EscolaAcores As Boolean = New InovarDal.DALIDENT.Escola(IDEscola).Fk_Dre = 6

        ' ListaTurmaAgrupadasMISI_Prof is read without a Nothing check inside this loop, so it
        ' must be non-null whenever this list has students. EscolaAcores is computed once per call
        ' and goes to Matricula for professional and recurrent students only.
        If ListaAlunosProfissional IsNot Nothing Then
            For Each AP As DALDTOs.DTODadosAlunoMISI In ListaAlunosProfissional

                ' 16-12-2020 agora alterei isto tudo para ser igual ao cursos recorrentes
                Dim XEIdentificacao As XElement = Identificacao(AP.Nome_Aluno, AP.Tipo_Identificacao, AP.Numero_Identificacao, IIf(AP.Data_Nascimento = "", Date.Now(), AP.Data_Nascimento), AP.Nacionalidade_Aluno, AP.Naturalidade_Aluno, AP.Sexo_Aluno)
                ' The contact and guardian builders take the same fields for all three student
                ' kinds; only the enrolment and other-information builders differ between the
                ' loops.
                Dim XEContacto As XElement = Contacto(AP.Morada_Aluno, AP.Codigo_Postal, AP.Cod_DistritoResidencia, AP.Cod_ConcelhoResidencia, AP.Cod_FreguesiaResidencia, AP.Telefone_Aluno, AP.Email_Aluno)
                Dim XEPai As XElement = Nothing
                ' Parent elements are built only when Tem_Pai or Tem_Mae is set; otherwise Raiz
                ' receives Nothing in that parent's position.
                If AP.Tem_Pai Then XEPai = Pai(AP.Naturalidade_Pai, AP.Nacionalidade_Pai, AP.Formacao_Pai, AP.Profissao_Pai, AP.Emprego_Pai)
                Dim XEMae As XElement = Nothing
                If AP.Tem_Mae Then XEMae = Mae(AP.Naturalidade_Mae, AP.Nacionalidade_Mae, AP.Formacao_Mae, AP.Profissao_Mae, AP.Emprego_Mae)
                Dim XEEncarregadoEducacao As XElement = EncarregadoEducacao2122(AP.Codigo_EE, AP.Naturalidade_EE, AP.Nacionalidade_EE, AP.Formacao_EE, AP.Profissao_EE, AP.Emprego_EE,
                                                                                AP.nomeEE, AP.tipoBIEE, AP.digitoControloBIEE, AP.BIEE, AP.dataNascimentoEE, AP.sexoEE, AP.nifEE,
                                                                                AP.moradaEE, AP.cpCompletoEE, AP.codFreguesiaEE, AP.codConcelhoEE, AP.codDistritoEE, AP.telefoneEE, AP.emailEE)

                ' 2023-02-06 obter o codigo de turma
                Dim codigoTurmaMISI As String = AP.CodigoTurma_Misi
                ' A class found in the grouped dictionary replaces the student's own
                ' CodigoTurma_Misi with a code rebuilt from the school year and the grouped class
                ' ID; a class not found keeps the stored code.
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(AP.PK_Turma) Then
                    ' Each dictionary value is read by position, so it needs at least three
                    ' entries and numeric text in the first two, or CInt throws. For example, a
                    ' value of {"42", "10", ...} for this PK_Turma gives grouped class 42, and the
                    ' code is built from AnoLectivo and 42.
                    Dim IDTurmaAgrupada As Integer = CInt(ListaTurmaAgrupadasMISI_Prof(AP.PK_Turma)(0))
                    Dim FK_AnoTurma As Integer = CInt(ListaTurmaAgrupadasMISI_Prof(AP.PK_Turma)(1))
                    Dim Periodicidade As String = ListaTurmaAgrupadasMISI_Prof(AP.PK_Turma)(2)
                    codigoTurmaMISI = ServicoMISI.ConstroiCodigoTurmaParaMISI(AnoLectivo, IDTurmaAgrupada, True, False, False)  ' A Matricula é uma turma Profissional, logo F = True, EFA = False
                End If

                ' 09-12-2020 ainda estou relutante ao fim disto tudo....
                Dim XEMatricula As XElement = Matricula(True, False, False, AP.FK_AnoTurma, AP.FK_AnoTurma, AP.PK_Matricula, AP.PK_Turma, codigoTurmaMISI, AP.Codigo_Escola, AP.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, AP.Trabalhador_Estudante, AP.Escalao_ASE, AP.Aluno_Deficiente, AP.Despacho_502005, AP.Cod_CursoME, AP.Curriculo_Alternativo, ListaClassificacoesProfissional, Nothing, Nothing, ListaFaltasProfissional, Nothing, AP.Aluno_PIEF, ListaTurmaAgrupadasMISI_Prof, EscolaAcores, AP.reduzTurma, AP.aec)


                ' For professional and recurrent students the other-information element also
                ' carries the initiatives and family-allowance brackets, which the decree-law loop
                ' leaves out by calling OutraInformacaoEFA.
                Dim XEOutraInformacao As XElement = OutraInformacao(AP.Subsidio_SSCGA, AP.Numero_SSCGA, AP.Escalao_EIniciativas, AP.Escalao_AbonoFamilia, AP.Tem_Computador, AP.Tem_Internet, AP.NIF_Aluno, AP.SNS_Aluno, AP.NumUnicoAluno)

                ' Each student adds exactly one root element keyed by ID_MatriculaMISI; no check
                ' for repeated IDs is made, so a student present in two lists yields two elements.
                ListaRetorno.Add(Raiz(AP.ID_MatriculaMISI, XEIdentificacao, XEContacto, XEPai, XEMae, XEEncarregadoEducacao, XEMatricula, XEOutraInformacao))
            Next
        End If

        ' Recurrent students follow the professional steps, except that no grouped-class lookup
        ' replaces their class code; the recurrent grouped-class dictionary is only passed on to
        ' Matricula.
        If ListaAlunosRecorrente IsNot Nothing Then
            For Each AR As DALDTOs.DTODadosAlunoMISI In ListaAlunosRecorrente

                ' IIf evaluates both branches and returns Object, so an empty Data_Nascimento is
                ' replaced by the current date and a non-empty one is handed on as stored.
                Dim XEIdentificacao As XElement = Identificacao(AR.Nome_Aluno, AR.Tipo_Identificacao, AR.Numero_Identificacao, IIf(AR.Data_Nascimento = "", Date.Now(), AR.Data_Nascimento), AR.Nacionalidade_Aluno, AR.Naturalidade_Aluno, AR.Sexo_Aluno)
                Dim XEContacto As XElement = Contacto(AR.Morada_Aluno, AR.Codigo_Postal, AR.Cod_DistritoResidencia, AR.Cod_ConcelhoResidencia, AR.Cod_FreguesiaResidencia, AR.Telefone_Aluno, AR.Email_Aluno)
                Dim XEPai As XElement = Nothing
                If AR.Tem_Pai Then XEPai = Pai(AR.Naturalidade_Pai, AR.Nacionalidade_Pai, AR.Formacao_Pai, AR.Profissao_Pai, AR.Emprego_Pai)
                Dim XEMae As XElement = Nothing
                If AR.Tem_Mae Then XEMae = Mae(AR.Naturalidade_Mae, AR.Nacionalidade_Mae, AR.Formacao_Mae, AR.Profissao_Mae, AR.Emprego_Mae)
                Dim XEEncarregadoEducacao As XElement = EncarregadoEducacao2122(AR.Codigo_EE, AR.Naturalidade_EE, AR.Nacionalidade_EE, AR.Formacao_EE, AR.Profissao_EE, AR.Emprego_EE,
                                                                                AR.nomeEE, AR.tipoBIEE, AR.digitoControloBIEE, AR.BIEE, AR.dataNascimentoEE, AR.sexoEE, AR.nifEE,
                                                                                AR.moradaEE, AR.cpCompletoEE, AR.codFreguesiaEE, AR.codConcelhoEE, AR.codDistritoEE, AR.telefoneEE, AR.emailEE)

                ' Compared with the professional call, the leading flags become (False, True,
                ' False) and AR.CodigoTurma_Misi is used as stored. The absence dictionary also
                ' changes slot: professional students pass ListaFaltasProfissional then Nothing,
                ' and recurrent students pass Nothing then ListaFaltasRecorrente. The
                ' classification dictionary stays in the same slot for both.
                Dim XEMatricula As XElement = Matricula(False, True, False, AR.FK_AnoTurma, AR.FK_AnoTurma, AR.PK_Matricula, AR.PK_Turma, AR.CodigoTurma_Misi, AR.Codigo_Escola, AR.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, AR.Trabalhador_Estudante, AR.Escalao_ASE, AR.Aluno_Deficiente, AR.Despacho_502005, AR.Cod_CursoME, AR.Curriculo_Alternativo, ListaClassificacoesRecorrente, Nothing, Nothing, Nothing, ListaFaltasRecorrente, AR.Aluno_PIEF, ListaTurmaAgrupadasMISI_Rec, EscolaAcores, AR.reduzTurma, AR.aec)

                Dim XEOutraInformacao As XElement = OutraInformacao(AR.Subsidio_SSCGA, AR.Numero_SSCGA, AR.Escalao_EIniciativas, AR.Escalao_AbonoFamilia, AR.Tem_Computador, AR.Tem_Internet, AR.NIF_Aluno, AR.SNS_Aluno, AR.NumUnicoAluno)

                ListaRetorno.Add(Raiz(AR.ID_MatriculaMISI, XEIdentificacao, XEContacto, XEPai, XEMae, XEEncarregadoEducacao, XEMatricula, XEOutraInformacao))
            Next
        End If

        ' Decree-law students are built last and, unlike the other loops, pass no reduzTurma or
        ' aec values.
        If ListaAlunosDecLei357 IsNot Nothing Then

            ' The decree-law cut-off is a date string fixed to 20 August of AnoLectivo; for
            ' example, 2025 gives "20-08-2025". It is passed alongside the caller's DataMaxima
            ' rather than replacing it.
            Dim DataMaximaDecLei357 As String = "20-08-" & AnoLectivo

            For Each AlunoDecLei357 As DALDTOs.DTODadosAlunoMISI In ListaAlunosDecLei357
                Dim XEIdentificacao As XElement = Identificacao(AlunoDecLei357.Nome_Aluno, AlunoDecLei357.Tipo_Identificacao, AlunoDecLei357.Numero_Identificacao, IIf(AlunoDecLei357.Data_Nascimento = "", Date.Now(), AlunoDecLei357.Data_Nascimento), AlunoDecLei357.Nacionalidade_Aluno, AlunoDecLei357.Naturalidade_Aluno, AlunoDecLei357.Sexo_Aluno)
                Dim XEContacto As XElement = Contacto(AlunoDecLei357.Morada_Aluno, AlunoDecLei357.Codigo_Postal, AlunoDecLei357.Cod_DistritoResidencia, AlunoDecLei357.Cod_ConcelhoResidencia, AlunoDecLei357.Cod_FreguesiaResidencia, AlunoDecLei357.Telefone_Aluno, AlunoDecLei357.Email_Aluno)
                Dim XEPai As XElement = Nothing
                If AlunoDecLei357.Tem_Pai Then XEPai = Pai(AlunoDecLei357.Naturalidade_Pai, AlunoDecLei357.Nacionalidade_Pai, AlunoDecLei357.Formacao_Pai, AlunoDecLei357.Profissao_Pai, AlunoDecLei357.Emprego_Pai)
                Dim XEMae As XElement = Nothing
                If AlunoDecLei357.Tem_Mae Then XEMae = Mae(AlunoDecLei357.Naturalidade_Mae, AlunoDecLei357.Nacionalidade_Mae, AlunoDecLei357.Formacao_Mae, AlunoDecLei357.Profissao_Mae, AlunoDecLei357.Emprego_Mae)
                Dim XEEncarregadoEducacao As XElement = EncarregadoEducacao2122(AlunoDecLei357.Codigo_EE, AlunoDecLei357.Naturalidade_EE, AlunoDecLei357.Nacionalidade_EE, AlunoDecLei357.Formacao_EE, AlunoDecLei357.Profissao_EE, AlunoDecLei357.Emprego_EE,
                                                                                AlunoDecLei357.nomeEE, AlunoDecLei357.tipoBIEE, AlunoDecLei357.digitoControloBIEE, AlunoDecLei357.BIEE, AlunoDecLei357.dataNascimentoEE, AlunoDecLei357.sexoEE, AlunoDecLei357.nifEE,
                                                                                AlunoDecLei357.moradaEE, AlunoDecLei357.cpCompletoEE, AlunoDecLei357.codFreguesiaEE, AlunoDecLei357.codConcelhoEE, AlunoDecLei357.codDistritoEE, AlunoDecLei357.telefoneEE, AlunoDecLei357.emailEE)

                ' Decree-law enrolments use their own builder, which gets neither the
                ' classification, absence nor grouped-class dictionaries, nor EscolaAcores.
                Dim XEMatricula As XElement = Matricula_DecLei357(MomentoExportacao, AlunoDecLei357.Codigo_Escola, AnoLectivo, AlunoDecLei357.PK_Matricula, AlunoDecLei357.PK_Turma, AlunoDecLei357.CodigoTurma_Misi, DataMaxima, DataMaximaDecLei357)

                ' OutraInformacaoEFA receives the same fields as OutraInformacao minus
                ' Escalao_EIniciativas and Escalao_AbonoFamilia.
                Dim XEOutraInformacao As XElement = OutraInformacaoEFA(AlunoDecLei357.Subsidio_SSCGA, AlunoDecLei357.Numero_SSCGA, AlunoDecLei357.Tem_Computador, AlunoDecLei357.Tem_Internet, AlunoDecLei357.NIF_Aluno, AlunoDecLei357.SNS_Aluno, AlunoDecLei357.NumUnicoAluno)

                ListaRetorno.Add(Raiz(AlunoDecLei357.ID_MatriculaMISI, XEIdentificacao, XEContacto, XEPai, XEMae, XEEncarregadoEducacao, XEMatricula, XEOutraInformacao))
            Next
        End If

        ' The list is returned even when empty, and within each kind the elements keep the order
        ' of the input list, so any ordering callers need must come from those lists.
        Return ListaRetorno
    End Function

End Class
