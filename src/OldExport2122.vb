' Builds one XML record per enrolled student for the MISI export, covering three optional student
' lists in turn: professional regime, recurrent regime and those under DecLei357. For each student
' the section builders of this partial class (Identificacao, Contacto, Pai, Mae,
' EncarregadoEducacao2122, a matriculation builder and an other-information builder) each yield an
' XElement, and Raiz joins them under the student's MISI enrolment id. The only shared state is
' the ExportacaoMISIService instance made in the constructor, which recomputes the MISI class code
' for professional students whose class sits in a grouped class.
Imports System.Data.SqlTypes
Imports InovarDal
Imports InovarDal.Domain
Imports InovarServices.DALDTOs

Partial Public Class OldExport2122
    ''' <summary>
    ''' Created once per instance by the constructor and read only when a professional student's
    ''' class is found in the grouped-class dictionary.
    ''' </summary>
    Private ServicoMISI As InovarServices.GLOBAL_.ExportacaoMISIService

    Public Sub New()
        ServicoMISI = New InovarServices.GLOBAL_.ExportacaoMISIService
    End Sub
    ''' <summary>
    ''' Returns records in a fixed order (all professional, then all recurrent, then all DecLei357);
    ''' a list passed as Nothing is skipped, so with all three Nothing the result is an empty list.
    ''' </summary>
    Public Function DadosAlunos2021(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal MomentoExportacao As Integer, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal DataMinimaMomentoExportacao As Date, ByVal DataMaxima As String, ByVal ListaAlunosProfissional As List(Of DTODadosAlunoMISI), ByVal ListaAlunosRecorrente As List(Of DTODadosAlunoMISI), ByVal ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ByVal ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ByVal ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI)), ByVal ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ByVal ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), ByVal ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)), ByVal ListaAlunosDecLei357 As List(Of DTODadosAlunoMISI), ByVal ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)
        Dim txtMISI As XElement
        Dim listaTXT As New List(Of XElement)
        Dim Identificacao As XElement
        Dim Contacto As XElement
        Dim Pai As XElement
        Dim Mae As XElement
        Dim EE As XElement
        Dim DadosMatricula As XElement
        Dim OutraInfo As XElement
        ' Looked up once per call rather than per student; the flag is true only when the school's
        ' Fk_Dre equals 6 and is handed unchanged to every Matricula call.
        Dim EscolaAcores As Boolean = (New InovarDal.DALIDENT.Escola(IDEscola)).Fk_Dre = 6
        Dim codTurmaMISI As String

        '===========================
        '=== BACKUP 2122 ===========
        '===========================
        '==== ALUNOS REGIME PROFISSIONAL
        If ListaAlunosProfissional IsNot Nothing Then
            For Each dadosAluno In ListaAlunosProfissional
                ' An empty birth date, or Nothing, since VB treats Nothing = "" as true, is
                ' replaced by the current moment. IIf evaluates both branches before choosing, and
                ' CDate raises an exception if a non-empty value cannot be read as a date.
                Identificacao = Me.Identificacao(dadosAluno.Nome_Aluno, dadosAluno.Tipo_Identificacao, dadosAluno.Numero_Identificacao, CDate(IIf(dadosAluno.Data_Nascimento = "", Date.Now, dadosAluno.Data_Nascimento)), dadosAluno.Nacionalidade_Aluno, dadosAluno.Naturalidade_Aluno, dadosAluno.Sexo_Aluno)
                Contacto = Me.Contacto(dadosAluno.Morada_Aluno, dadosAluno.Codigo_Postal, dadosAluno.Cod_DistritoResidencia, dadosAluno.Cod_ConcelhoResidencia, dadosAluno.Cod_FreguesiaResidencia, dadosAluno.Telefone_Aluno, dadosAluno.Email_Aluno)
                ' Pai and Mae are reassigned on every pass, either to a new element or to Nothing,
                ' so a student without a father or mother never inherits the previous student's
                ' section; Raiz receives the Nothing as is.
                If dadosAluno.Tem_Pai Then Pai = Me.Pai(dadosAluno.Naturalidade_Pai, dadosAluno.Nacionalidade_Pai, dadosAluno.Formacao_Pai, dadosAluno.Profissao_Pai, dadosAluno.Emprego_Pai) Else Pai = Nothing
                If dadosAluno.Tem_Mae Then Mae = Me.Mae(dadosAluno.Naturalidade_Mae, dadosAluno.Nacionalidade_Mae, dadosAluno.Formacao_Mae, dadosAluno.Profissao_Mae, dadosAluno.Emprego_Mae) Else Mae = Nothing
                EE = Me.EncarregadoEducacao2122(dadosAluno.Codigo_EE, dadosAluno.Naturalidade_EE, dadosAluno.Nacionalidade_EE, dadosAluno.Formacao_EE, dadosAluno.Profissao_EE, dadosAluno.Emprego_EE, dadosAluno.nomeEE, dadosAluno.tipoBIEE, dadosAluno.digitoControloBIEE, dadosAluno.BIEE, dadosAluno.dataNascimentoEE, dadosAluno.sexoEE, dadosAluno.nifEE, dadosAluno.moradaEE, dadosAluno.cpCompletoEE, dadosAluno.codFreguesiaEE, dadosAluno.codConcelhoEE, dadosAluno.codDistritoEE, dadosAluno.telefoneEE, dadosAluno.emailEE)

                'O código da turma nao é o mesmo entre o 9 e o 10 ,/buscar o nivel anterior é feito no classificacoesMISI
                codTurmaMISI = dadosAluno.CodigoTurma_Misi
                ' Keyed by the student's PK_Turma; when present, the student's own
                ' CodigoTurma_Misi is discarded and the code is rebuilt from the grouped class.
                If (ListaTurmaAgrupadasMISI_Prof.ContainsKey(dadosAluno.PK_Turma)) Then
                    ' The dictionary holds strings, so entries 0 and 1 are converted implicitly to
                    ' Integer; a non-numeric entry raises an exception here. Entry 0 is the
                    ' grouped class id passed to the service.
                    Dim IDTurmaAgrupada As Integer = ListaTurmaAgrupadasMISI_Prof(dadosAluno.PK_Turma)(0)
                    Dim anoSaida As Integer = ListaTurmaAgrupadasMISI_Prof(dadosAluno.PK_Turma)(1)
                    Dim anoCursoBase As String = ListaTurmaAgrupadasMISI_Prof(dadosAluno.PK_Turma)(2)
                    ' The three flags follow the same pattern as the professional Matricula call
                    ' below (first true, the other two false), matching the regime of this list.
                    codTurmaMISI = ServicoMISI.ConstroiCodigoTurmaParaMISI(AnoLectivo, IDTurmaAgrupada, True, False, False)
                End If
                ' The leading flags (True, False, False) select the professional regime.
                ' FK_AnoTurma fills both year parameters. Professional classifications and
                ' absences go in their own slots while the recurrent slots stay Nothing, and
                ' codTurmaMISI may be the rebuilt grouped-class code from above.
                DadosMatricula = Me.Matricula(True, False, False, dadosAluno.FK_AnoTurma, dadosAluno.FK_AnoTurma, dadosAluno.PK_Matricula, dadosAluno.PK_Turma, codTurmaMISI, dadosAluno.Codigo_Escola, dadosAluno.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, dadosAluno.Trabalhador_Estudante, dadosAluno.Escalao_ASE, dadosAluno.Aluno_Deficiente, dadosAluno.Despacho_502005, dadosAluno.Cod_CursoME, dadosAluno.Curriculo_Alternativo, ListaClassificacoesProfissional, Nothing, Nothing, ListaFaltasProfissional, Nothing, dadosAluno.Aluno_PIEF, ListaTurmaAgrupadasMISI_Prof, EscolaAcores, dadosAluno.reduzTurma, dadosAluno.aec)

                OutraInfo = Me.OutraInformacao(dadosAluno.Subsidio_SSCGA, dadosAluno.Numero_SSCGA, dadosAluno.Escalao_EIniciativas, dadosAluno.Escalao_AbonoFamilia, dadosAluno.Tem_Computador, dadosAluno.Tem_Internet, dadosAluno.NIF_Aluno, dadosAluno.SNS_Aluno, dadosAluno.NumUnicoAluno)
                ' Raiz wraps the seven sections under the student's ID_MatriculaMISI; Pai and Mae
                ' may be Nothing here.
                txtMISI = Me.Raiz(dadosAluno.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, EE, DadosMatricula, OutraInfo)
                listaTXT.Add(txtMISI)
            Next
        End If

        ' Same section sequence as the professional loop, but no grouped-class lookup is done, so
        ' the student's CodigoTurma_Misi is always used as the class code.
        If ListaAlunosRecorrente IsNot Nothing Then
            For Each dadosAluno In ListaAlunosRecorrente
                Identificacao = Me.Identificacao(dadosAluno.Nome_Aluno, dadosAluno.Tipo_Identificacao, dadosAluno.Numero_Identificacao, CDate(IIf(dadosAluno.Data_Nascimento = "", Date.Now, dadosAluno.Data_Nascimento)), dadosAluno.Nacionalidade_Aluno, dadosAluno.Naturalidade_Aluno, dadosAluno.Sexo_Aluno)
                Contacto = Me.Contacto(dadosAluno.Morada_Aluno, dadosAluno.Codigo_Postal, dadosAluno.Cod_DistritoResidencia, dadosAluno.Cod_ConcelhoResidencia, dadosAluno.Cod_FreguesiaResidencia, dadosAluno.Telefone_Aluno, dadosAluno.Email_Aluno)
                If dadosAluno.Tem_Pai Then Pai = Me.Pai(dadosAluno.Naturalidade_Pai, dadosAluno.Nacionalidade_Pai, dadosAluno.Formacao_Pai, dadosAluno.Profissao_Pai, dadosAluno.Emprego_Pai) Else Pai = Nothing
                If dadosAluno.Tem_Mae Then Mae = Me.Mae(dadosAluno.Naturalidade_Mae, dadosAluno.Nacionalidade_Mae, dadosAluno.Formacao_Mae, dadosAluno.Profissao_Mae, dadosAluno.Emprego_Mae) Else Mae = Nothing
                EE = Me.EncarregadoEducacao2122(dadosAluno.Codigo_EE, dadosAluno.Naturalidade_EE, dadosAluno.Nacionalidade_EE, dadosAluno.Formacao_EE, dadosAluno.Profissao_EE, dadosAluno.Emprego_EE, dadosAluno.nomeEE, dadosAluno.tipoBIEE, dadosAluno.digitoControloBIEE, dadosAluno.BIEE, dadosAluno.dataNascimentoEE, dadosAluno.sexoEE, dadosAluno.nifEE, dadosAluno.moradaEE, dadosAluno.cpCompletoEE, dadosAluno.codFreguesiaEE, dadosAluno.codConcelhoEE, dadosAluno.codDistritoEE, dadosAluno.telefoneEE, dadosAluno.emailEE)
                ' The flags (False, True, False) select the recurrent regime. Recurrent
                ' classifications take the first classification slot, and recurrent absences move
                ' one slot further than in the professional call, with the professional absence
                ' slot left Nothing. The recurrent grouped-class dictionary is passed through for
                ' Matricula itself to use.
                DadosMatricula = Me.Matricula(False, True, False, dadosAluno.FK_AnoTurma, dadosAluno.FK_AnoTurma, dadosAluno.PK_Matricula, dadosAluno.PK_Turma, dadosAluno.CodigoTurma_Misi, dadosAluno.Codigo_Escola, dadosAluno.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, dadosAluno.Trabalhador_Estudante, dadosAluno.Escalao_ASE, dadosAluno.Aluno_Deficiente, dadosAluno.Despacho_502005, dadosAluno.Cod_CursoME, dadosAluno.Curriculo_Alternativo, ListaClassificacoesRecorrente, Nothing, Nothing, Nothing, ListaFaltasRecorrente, dadosAluno.Aluno_PIEF, ListaTurmaAgrupadasMISI_Rec, EscolaAcores, dadosAluno.reduzTurma, dadosAluno.aec)
                OutraInfo = Me.OutraInformacao(dadosAluno.Subsidio_SSCGA, dadosAluno.Numero_SSCGA, dadosAluno.Escalao_EIniciativas, dadosAluno.Escalao_AbonoFamilia, dadosAluno.Tem_Computador, dadosAluno.Tem_Internet, dadosAluno.NIF_Aluno, dadosAluno.SNS_Aluno, dadosAluno.NumUnicoAluno)
                txtMISI = Me.Raiz(dadosAluno.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, EE, DadosMatricula, OutraInfo)
                listaTXT.Add(txtMISI)
            Next
        End If

        ' Students in this list get a reduced matriculation and other-information section instead
        ' of the general Matricula and OutraInformacao builders.
        If ListaAlunosDecLei357 IsNot Nothing Then
            ' Built once for the whole list by appending AnoLectivo to a fixed day-month prefix,
            ' so AnoLectivo 2021 gives a string ending in "-2021". The same string is passed to
            ' every Matricula_DecLei357 call.
            Dim dataEFA As String = "20-08-" & AnoLectivo
            For Each dadosAluno In ListaAlunosDecLei357
                Identificacao = Me.Identificacao(dadosAluno.Nome_Aluno, dadosAluno.Tipo_Identificacao, dadosAluno.Numero_Identificacao, CDate(IIf(dadosAluno.Data_Nascimento = "", Date.Now, dadosAluno.Data_Nascimento)), dadosAluno.Nacionalidade_Aluno, dadosAluno.Naturalidade_Aluno, dadosAluno.Sexo_Aluno)
                Contacto = Me.Contacto(dadosAluno.Morada_Aluno, dadosAluno.Codigo_Postal, dadosAluno.Cod_DistritoResidencia, dadosAluno.Cod_ConcelhoResidencia, dadosAluno.Cod_FreguesiaResidencia, dadosAluno.Telefone_Aluno, dadosAluno.Email_Aluno)
                If dadosAluno.Tem_Pai Then Pai = Me.Pai(dadosAluno.Naturalidade_Pai, dadosAluno.Nacionalidade_Pai, dadosAluno.Formacao_Pai, dadosAluno.Profissao_Pai, dadosAluno.Emprego_Pai) Else Pai = Nothing
                If dadosAluno.Tem_Mae Then Mae = Me.Mae(dadosAluno.Naturalidade_Mae, dadosAluno.Nacionalidade_Mae, dadosAluno.Formacao_Mae, dadosAluno.Profissao_Mae, dadosAluno.Emprego_Mae) Else Mae = Nothing
                EE = Me.EncarregadoEducacao2122(dadosAluno.Codigo_EE, dadosAluno.Naturalidade_EE, dadosAluno.Nacionalidade_EE, dadosAluno.Formacao_EE, dadosAluno.Profissao_EE, dadosAluno.Emprego_EE, dadosAluno.nomeEE, dadosAluno.tipoBIEE, dadosAluno.digitoControloBIEE, dadosAluno.BIEE, dadosAluno.dataNascimentoEE, dadosAluno.sexoEE, dadosAluno.nifEE, dadosAluno.moradaEE, dadosAluno.cpCompletoEE, dadosAluno.codFreguesiaEE, dadosAluno.codConcelhoEE, dadosAluno.codDistritoEE, dadosAluno.telefoneEE, dadosAluno.emailEE)
                ' Needs only the export moment, school code, year, enrolment and class keys, MISI
                ' class code, DataMaxima and the fixed date string; no classification or absence
                ' dictionaries are passed for these students.
                DadosMatricula = Matricula_DecLei357(MomentoExportacao, dadosAluno.Codigo_Escola, AnoLectivo, dadosAluno.PK_Matricula, dadosAluno.PK_Turma, dadosAluno.CodigoTurma_Misi, DataMaxima, dataEFA)
                ' Unlike OutraInformacao, this call receives no Escalao_EIniciativas or
                ' Escalao_AbonoFamilia values.
                OutraInfo = OutraInformacaoEFA(dadosAluno.Subsidio_SSCGA, dadosAluno.Numero_SSCGA, dadosAluno.Tem_Computador, dadosAluno.Tem_Internet, dadosAluno.NIF_Aluno, dadosAluno.SNS_Aluno, dadosAluno.NumUnicoAluno)
                txtMISI = Me.Raiz(dadosAluno.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, EE, DadosMatricula, OutraInfo)
                listaTXT.Add(txtMISI)
            Next
        End If

        ' Each XElement corresponds to exactly one input student, so the count equals the sum of
        ' the sizes of the non-Nothing input lists.
        Return listaTXT
    End Function


End Class
