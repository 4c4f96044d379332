' Builds the per-student XML records for a school-year export. DadosAlunos1920 walks up to four
' student lists in a fixed order: professional, recurrent, EFA and DecLei357. For each student it
' assembles identification, contact, parent, guardian, enrolment and other-information elements
' through the class's own builder methods, then wraps them with Raiz. The school is loaded once to
' derive a flag that both the professional and recurrent enrolments receive. The
' ExportacaoMISIService held in a field is used only to rebuild class codes for grouped
' professional classes.
Imports InovarServices
Imports InovarServices.DALDTOs

Partial Public Class OldExport1920
    ''' <summary>
    ''' One service instance per OldExport1920 object. It is reused for every grouped professional
    ''' class, so the loop creates no new service per student.
    ''' </summary>
    Private ServicoMISI As New InovarServices.GLOBAL_.ExportacaoMISIService
    ''' <summary>
    ''' Returns one Raiz element per exported student. A student list passed as Nothing is simply
    ''' skipped, so a call with all four lists Nothing returns an empty list rather than failing.
    ''' Every student path calls EncarregadoEducacao1920, and Pai and Mae when their flags are set.
    ''' The enrolment builder differs per path, and each one takes a different subset of the lookup
    ''' dictionaries.
    ''' </summary>
    Public Function DadosAlunos1920(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal MomentoExportacao As Integer, ByVal DataInicio As Date, ByVal DataFim As Date,
                                       ByVal DataMinimaMomentoExportacao As Date,
                                       ByVal DataMaxima As String,
                                       ByVal ListaAlunosEFA As List(Of DTODadosAlunoMISI),
                                       ByVal ListaAlunosProfissional As List(Of DTODadosAlunoMISI),
                                       ByVal ListaAlunosRecorrente As List(Of DTODadosAlunoMISI),
                                       ByVal ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
                                       ByVal ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
                                       ByVal ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI)),
                                       ByVal ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ByVal ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                                       ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), ByVal ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)),
                                       ByVal ListaAlunosDecLei357 As List(Of DTODadosAlunoMISI), ByVal ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)

        Dim ListaRetorno As New List(Of XElement)

        ' Evaluated once before any loop and true only when the loaded school's Fk_Dre equals 6.
        ' Only the professional and recurrent Matricula calls receive it; the EFA and DecLei357
        ' enrolment builders never see it.
        Dim EscolaAcores As Boolean = (New InovarDal.DALIDENT.Escola(IDEscola).Fk_Dre = 6)

        If ListaAlunosProfissional IsNot Nothing Then
            For Each d In ListaAlunosProfissional
                ' A blank birth date is replaced by the current date. Any other value is parsed by
                ' CDate under the current culture's date rules, so an unparseable string throws
                ' and ends the whole call with no partial result returned.
                Dim Identificacao As XElement = Me.Identificacao(d.Nome_Aluno, d.Tipo_Identificacao, d.Numero_Identificacao,
                                                                 CDate(IIf(d.Data_Nascimento = "", Date.Now, d.Data_Nascimento)),
                                                                 d.Nacionalidade_Aluno, d.Naturalidade_Aluno,
                                                                 d.Sexo_Aluno)
                Dim Contacto As XElement = Me.Contacto(d.Morada_Aluno, d.Codigo_Postal, d.Cod_DistritoResidencia, d.Cod_ConcelhoResidencia, d.Cod_FreguesiaResidencia, d.Telefone_Aluno, d.Email_Aluno)
                Dim Pai As XElement = Nothing
                ' Parent elements are built only when the matching flag is set; otherwise Nothing
                ' reaches Raiz in that position. The guardian element below is built for every
                ' student regardless.
                If d.Tem_Pai Then
                    Pai = Me.Pai(d.Naturalidade_Pai, d.Nacionalidade_Pai, d.Formacao_Pai, d.Profissao_Pai, d.Emprego_Pai)
                End If
                Dim Mae As XElement = Nothing
                If d.Tem_Mae Then
                    Mae = Me.Mae(d.Naturalidade_Mae, d.Nacionalidade_Mae, d.Formacao_Mae, d.Profissao_Mae, d.Emprego_Mae)
                End If
                Dim EncEduc As XElement = EncarregadoEducacao1920(d.Codigo_EE, d.Naturalidade_EE, d.Nacionalidade_EE, d.Formacao_EE, d.Profissao_EE, d.Emprego_EE, d.nomeEE, d.tipoBIEE, d.digitoControloBIEE, d.BIEE, d.dataNascimentoEE, d.sexoEE, d.nifEE, d.moradaEE, d.cpCompletoEE, d.codFreguesiaEE, d.codConcelhoEE, d.codDistritoEE, d.telefoneEE, d.emailEE)
                ' Starts as the student's own class code and is replaced only when PK_Turma is a
                ' key of the professional grouping map. For example, a student whose PK_Turma is
                ' in the map gets a code built from AnoLectivo and the group's first entry instead
                ' of CodigoTurma_Misi.
                Dim codigoMisi As String = d.CodigoTurma_Misi
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(d.PK_Turma) Then
                    ' A grouped entry must hold at least three strings. The first two are
                    ' converted to Integer and throw if they are not numeric. Only IDTurmaAgrupada goes
                    ' into the rebuilt code.
                    Dim IDTurmaAgrupada As Integer = ListaTurmaAgrupadasMISI_Prof(d.PK_Turma)(0)
                    Dim AnoTurma As Integer = ListaTurmaAgrupadasMISI_Prof(d.PK_Turma)(1)
                    Dim Letra As String = ListaTurmaAgrupadasMISI_Prof(d.PK_Turma)(2)
                    ' Uses the same True, False, False flag pattern as the professional Matricula
                    ' call below, so the rebuilt code and the enrolment are produced in the same
                    ' mode.
                    codigoMisi = ServicoMISI.ConstroiCodigoTurmaParaMISI(AnoLectivo, IDTurmaAgrupada, True, False, False)
                End If
                ' The three leading booleans mark the professional path; recurrent passes False,
                ' True, False instead. d.FK_AnoTurma fills two consecutive arguments. Professional
                ' classifications and faults take their slots, and the other two lookup slots stay
                ' Nothing. The grouping map is passed as well, together with the possibly rebuilt
                ' codigoMisi.
                Dim Matricula As XElement = Me.Matricula(True, False, False, d.FK_AnoTurma, d.FK_AnoTurma, d.PK_Matricula, d.PK_Turma, codigoMisi, d.Codigo_Escola, d.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, d.Trabalhador_Estudante, d.Escalao_ASE, d.Aluno_Deficiente, d.Despacho_502005, d.Cod_CursoME, d.Curriculo_Alternativo, ListaClassificacoesProfissional, Nothing, Nothing, ListaFaltasProfissional, Nothing, d.Aluno_PIEF, ListaTurmaAgrupadasMISI_Prof, EscolaAcores, d.reduzTurma, d.aec)
                Dim OutraInformacao As XElement = Me.OutraInformacao(d.Subsidio_SSCGA, d.Numero_SSCGA, d.Escalao_EIniciativas, d.Escalao_AbonoFamilia, d.Tem_Computador, d.Tem_Internet, d.NIF_Aluno)
                Dim Raiz As XElement = Me.Raiz(d.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, EncEduc, Matricula, OutraInformacao)
                ListaRetorno.Add(Raiz)
            Next
        End If

        If ListaAlunosRecorrente IsNot Nothing Then
            For Each d In ListaAlunosRecorrente
                Dim Identificacao As XElement = Me.Identificacao(d.Nome_Aluno, d.Tipo_Identificacao, d.Numero_Identificacao,
                                                                 CDate(IIf(d.Data_Nascimento = "", Date.Now, d.Data_Nascimento)),
                                                                 d.Nacionalidade_Aluno, d.Naturalidade_Aluno,
                                                                 d.Sexo_Aluno)
                Dim Contacto As XElement = Me.Contacto(d.Morada_Aluno, d.Codigo_Postal, d.Cod_DistritoResidencia, d.Cod_ConcelhoResidencia, d.Cod_FreguesiaResidencia, d.Telefone_Aluno, d.Email_Aluno)
                Dim Pai As XElement = Nothing
                If d.Tem_Pai Then
                    Pai = Me.Pai(d.Naturalidade_Pai, d.Nacionalidade_Pai, d.Formacao_Pai, d.Profissao_Pai, d.Emprego_Pai)
                End If
                Dim Mae As XElement = Nothing
                If d.Tem_Mae Then
                    Mae = Me.Mae(d.Naturalidade_Mae, d.Nacionalidade_Mae, d.Formacao_Mae, d.Profissao_Mae, d.Emprego_Mae)
                End If
                Dim EncEduc As XElement = EncarregadoEducacao1920(d.Codigo_EE, d.Naturalidade_EE, d.Nacionalidade_EE, d.Formacao_EE, d.Profissao_EE, d.Emprego_EE, d.nomeEE, d.tipoBIEE, d.digitoControloBIEE, d.BIEE, d.dataNascimentoEE, d.sexoEE, d.nifEE, d.moradaEE, d.cpCompletoEE, d.codFreguesiaEE, d.codConcelhoEE, d.codDistritoEE, d.telefoneEE, d.emailEE)
                ' Unlike the professional loop, no class code is rebuilt here: d.CodigoTurma_Misi
                ' is passed unchanged, and the recurrent grouping map goes to Matricula. Recurrent
                ' faults sit in the slot after the professional-faults slot, which is Nothing
                ' here.
                Dim Matricula As XElement = Me.Matricula(False, True, False, d.FK_AnoTurma, d.FK_AnoTurma, d.PK_Matricula, d.PK_Turma, d.CodigoTurma_Misi, d.Codigo_Escola, d.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, d.Trabalhador_Estudante, d.Escalao_ASE, d.Aluno_Deficiente, d.Despacho_502005, d.Cod_CursoME, d.Curriculo_Alternativo, ListaClassificacoesRecorrente, Nothing, Nothing, Nothing, ListaFaltasRecorrente, d.Aluno_PIEF, ListaTurmaAgrupadasMISI_Rec, EscolaAcores, d.reduzTurma, d.aec)
                Dim OutraInformacao As XElement = Me.OutraInformacao(d.Subsidio_SSCGA, d.Numero_SSCGA, d.Escalao_EIniciativas, d.Escalao_AbonoFamilia, d.Tem_Computador, d.Tem_Internet, d.NIF_Aluno)
                Dim Raiz As XElement = Me.Raiz(d.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, EncEduc, Matricula, OutraInformacao)
                ListaRetorno.Add(Raiz)
            Next
        End If

        If ListaAlunosEFA IsNot Nothing Then
            ' Built once per call from the school year alone. For example, AnoLectivo 2020 gives
            ' "20-08-2020". Every EFA student shares this end date.
            Dim DataFimEFA As String = "20-08-" & AnoLectivo.ToString
            For Each d In ListaAlunosEFA
                Dim Identificacao As XElement = Me.Identificacao(d.Nome_Aluno, d.Tipo_Identificacao, d.Numero_Identificacao,
                                                                 CDate(IIf(d.Data_Nascimento = "", Date.Now, d.Data_Nascimento)),
                                                                 d.Nacionalidade_Aluno, d.Naturalidade_Aluno,
                                                                 d.Sexo_Aluno)
                Dim Contacto As XElement = Me.Contacto(d.Morada_Aluno, d.Codigo_Postal, d.Cod_DistritoResidencia, d.Cod_ConcelhoResidencia, d.Cod_FreguesiaResidencia, d.Telefone_Aluno, d.Email_Aluno)
                Dim Pai As XElement = Nothing
                If d.Tem_Pai Then
                    Pai = Me.Pai(d.Naturalidade_Pai, d.Nacionalidade_Pai, d.Formacao_Pai, d.Profissao_Pai, d.Emprego_Pai)
                End If
                Dim Mae As XElement = Nothing
                If d.Tem_Mae Then
                    Mae = Me.Mae(d.Naturalidade_Mae, d.Nacionalidade_Mae, d.Formacao_Mae, d.Profissao_Mae, d.Emprego_Mae)
                End If
                Dim EncEduc As XElement = EncarregadoEducacao1920(d.Codigo_EE, d.Naturalidade_EE, d.Nacionalidade_EE, d.Formacao_EE, d.Profissao_EE, d.Emprego_EE, d.nomeEE, d.tipoBIEE, d.digitoControloBIEE, d.BIEE, d.dataNascimentoEE, d.sexoEE, d.nifEE, d.moradaEE, d.cpCompletoEE, d.codFreguesiaEE, d.codConcelhoEE, d.codDistritoEE, d.telefoneEE, d.emailEE)
                ' The EFA enrolment takes DataMinimaMomentoExportacao and the per-student
                ' discipline lookup instead of classifications, faults or grouping maps. It also
                ' receives both DataMaxima and the fixed DataFimEFA.
                Dim Matricula As XElement = Me.Matricula_EFA(MomentoExportacao, AnoLectivo, d.PK_Matricula, d.PK_Turma, d.CodigoTurma_Misi, d.Codigo_Escola, d.PK_Aluno, DataMaxima, DataFimEFA, DataMinimaMomentoExportacao, d.Aluno_Deficiente, ListaDisciplinasAlunosEFA, d.Escalao_ASE)
                ' Matricula_EFA can return Nothing, and such a student is left out entirely, even
                ' though the identification and other elements were already built. The EFA list
                ' can therefore yield fewer records than it has students, which none of the other
                ' three loops do.
                If Matricula IsNot Nothing Then
                    ' The EFA variant of the other-information element takes neither
                    ' Escalao_EIniciativas nor Escalao_AbonoFamilia.
                    Dim OutraInformacao As XElement = Me.OutraInformacaoEFA(d.Subsidio_SSCGA, d.Numero_SSCGA, d.Tem_Computador, d.Tem_Internet, d.NIF_Aluno)
                    Dim Raiz As XElement = Me.Raiz(d.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, EncEduc, Matricula, OutraInformacao)
                    ListaRetorno.Add(Raiz)
                End If
            Next
        End If

        If ListaAlunosDecLei357 IsNot Nothing Then
            ' Recomputed with the same value as in the EFA block, so the DecLei357 enrolments
            ' share the EFA end date even when the EFA list is Nothing.
            Dim DataFimEFA As String = "20-08-" & AnoLectivo.ToString
            For Each d In ListaAlunosDecLei357
                Dim Identificacao As XElement = Me.Identificacao(d.Nome_Aluno, d.Tipo_Identificacao, d.Numero_Identificacao,
                                                                 CDate(IIf(d.Data_Nascimento = "", Date.Now, d.Data_Nascimento)),
                                                                 d.Nacionalidade_Aluno, d.Naturalidade_Aluno,
                                                                 d.Sexo_Aluno)
                Dim Contacto As XElement = Me.Contacto(d.Morada_Aluno, d.Codigo_Postal, d.Cod_DistritoResidencia, d.Cod_ConcelhoResidencia, d.Cod_FreguesiaResidencia, d.Telefone_Aluno, d.Email_Aluno)
                Dim Pai As XElement = Nothing
                If d.Tem_Pai Then
                    Pai = Me.Pai(d.Naturalidade_Pai, d.Nacionalidade_Pai, d.Formacao_Pai, d.Profissao_Pai, d.Emprego_Pai)
                End If
                Dim Mae As XElement = Nothing
                If d.Tem_Mae Then
                    Mae = Me.Mae(d.Naturalidade_Mae, d.Nacionalidade_Mae, d.Formacao_Mae, d.Profissao_Mae, d.Emprego_Mae)
                End If
                Dim EncEduc As XElement = EncarregadoEducacao1920(d.Codigo_EE, d.Naturalidade_EE, d.Nacionalidade_EE, d.Formacao_EE, d.Profissao_EE, d.Emprego_EE, d.nomeEE, d.tipoBIEE, d.digitoControloBIEE, d.BIEE, d.dataNascimentoEE, d.sexoEE, d.nifEE, d.moradaEE, d.cpCompletoEE, d.codFreguesiaEE, d.codConcelhoEE, d.codDistritoEE, d.telefoneEE, d.emailEE)
                ' Receives no lookup dictionaries or grouping maps, only ids, the student's own
                ' class code and the two date strings. Its result is used without a Nothing check,
                ' so every DecLei357 student produces a record.
                Dim Matricula As XElement = Me.Matricula_DecLei357(MomentoExportacao, d.Codigo_Escola, AnoLectivo, d.PK_Matricula, d.PK_Turma, d.CodigoTurma_Misi, DataMaxima, DataFimEFA)
                Dim OutraInformacao As XElement = Me.OutraInformacaoEFA(d.Subsidio_SSCGA, d.Numero_SSCGA, d.Tem_Computador, d.Tem_Internet, d.NIF_Aluno)
                Dim Raiz As XElement = Me.Raiz(d.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, EncEduc, Matricula, OutraInformacao)
                ListaRetorno.Add(Raiz)
            Next
        End If

        ' Records come out grouped by path: professional, then recurrent, then EFA, then
        ' DecLei357. Within each group they keep the order of the input list.
        Return ListaRetorno
    End Function

End Class
