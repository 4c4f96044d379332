' Turns three groups of student records (professional courses, recurrent courses and students
' under Decreto Lei 357) into a list of XML student elements, one per record. DadosAlunos2021
' builds each element from smaller fragments returned by other members of this partial class:
' Identificacao, Contacto, Pai, Mae, EncarregadoEducacao2122, a Matricula variant, an
' OutraInformacao variant, and finally Raiz. The ServicoMISI field is shared state, used only to
' rebuild grouped class codes for professional students. Groups are processed in a fixed order, so
' the output lists professional students first, then recurrent, then Decreto Lei 357.
Partial Public Class OldExport2324

    ''' <summary>
    ''' Created with the instance and reused on every call. Only the professional loop uses it, to
    ''' turn a grouped class's statistics group into the class code written in the enrollment.
    ''' </summary>
    Private ServicoMISI As New InovarServices.GLOBAL_.ExportacaoMISIService

    ''' <summary>
    ''' Returns an empty list when all three student lists are Nothing. When ListaAlunosProfissional
    ''' is not Nothing, ListaTurmaAgrupadasMISI_Prof must also be non-null, because ContainsKey is
    ''' called on it for every professional student. The classification and absence dictionaries are
    ''' passed through unchanged for Matricula to look up.
    ''' </summary>
    Public Function DadosAlunos2021(IDEscola As Integer, AnoLectivo As Integer, MomentoExportacao As Integer, DataInicio As Date, DataFim As Date, DataMinimaMomentoExportacao As Date, DataMaxima As String, ListaAlunosProfissional As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI), ListaAlunosRecorrente As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI), ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOClassificacoesMISI)), ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOClassificacoesMISI)), ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI)), ListaFaltasProfissional As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOFaltasMISI)), ListaFaltasRecorrente As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOFaltasMISI)), ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)), ListaAlunosDecLei357 As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI), ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)

        Dim ListaAlunos As New List(Of XElement)

        Dim EscolaAec As New InovarDal.DALIDENT.Escola(IDEscola)
        ' True only when the school's Fk_Dre equals 6. The flag is passed to Matricula for
        ' professional and recurrent students but not to Matricula_DecLei357.
        Dim EscolaAcores As Boolean = (EscolaAec.Fk_Dre = 6)

        ' Adicionar os Cursos de Profissional
        ' ===================================

        If ListaAlunosProfissional IsNot Nothing Then
            ' The same fragment sequence is repeated in all three loops. The variant calls differ
            ' only in their Matricula and OutraInformacao steps, so a change to any shared
            ' fragment must be made in each loop.
            For Each Aluno As InovarServices.DALDTOs.DTODadosAlunoMISI In ListaAlunosProfissional
                ' Criar Identificacao
                Dim Identificacao As XElement = Me.Identificacao(Aluno.Nome_Aluno, Aluno.Tipo_Identificacao, Aluno.Numero_Identificacao, CDate(IIf(Aluno.Data_Nascimento = "", Date.Now, Aluno.Data_Nascimento)), Aluno.Nacionalidade_Aluno, Aluno.Naturalidade_Aluno, Aluno.Sexo_Aluno)
                ' Criar Contacto
                Dim Contacto As XElement = Me.Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, Aluno.Telefone_Aluno, Aluno.Email_Aluno)
                ' Criar Pai
                Dim Pai As XElement = Nothing
                ' When there is no father record, Pai stays Nothing and is passed to Raiz as
                ' Nothing. The mother fragment on the next branch follows the same rule.
                If Aluno.Tem_Pai = True Then
                    Pai = Me.Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)
                End If
                ' Criar Mãe
                Dim Mae As XElement = Nothing
                If Aluno.Tem_Mae = True Then
                    Mae = Me.Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)
                End If
                ' Criar Encarregado de Educaçao
                Dim EncEducacao As XElement = Me.EncarregadoEducacao2122(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE, Aluno.nomeEE, Aluno.tipoBIEE, Aluno.digitoControloBIEE, Aluno.BIEE, Aluno.dataNascimentoEE, Aluno.sexoEE, Aluno.nifEE, Aluno.moradaEE, Aluno.cpCompletoEE, Aluno.codFreguesiaEE, Aluno.codConcelhoEE, Aluno.codDistritoEE, Aluno.telefoneEE, Aluno.emailEE)

                ' Criar Matricula
                Dim CodigoTurmaMISI As String = Aluno.CodigoTurma_Misi
                ' The grouped-class dictionary is keyed by the class primary key. Only classes
                ' listed there get a rebuilt code. Any other class keeps the CodigoTurma_Misi
                ' value that came with the record.
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(Aluno.PK_Turma) Then
                    ' The list for a class must hold at least three entries, or indexing throws.
                    ' Each entry is a String converted implicitly to the declared type, so a
                    ' non-numeric entry at positions 0 or 1 fails the conversion. For example,
                    ' entries ("45","3","10") give statistics group 45, which is passed with
                    ' AnoLectivo and the flags True, False, False to build the code.
                    Dim FK_GrupoEstatisticaTurma As Integer = ListaTurmaAgrupadasMISI_Prof(Aluno.PK_Turma).Item(0)
                    Dim CodigoCurso As Integer = ListaTurmaAgrupadasMISI_Prof(Aluno.PK_Turma).Item(1)
                    Dim AnoTurma As String = ListaTurmaAgrupadasMISI_Prof(Aluno.PK_Turma).Item(2)
                    ' Constroi o codigoFinal da ListaAgrupadasMISI.
                    CodigoTurmaMISI = ServicoMISI.ConstroiCodigoTurmaParaMISI(AnoLectivo, FK_GrupoEstatisticaTurma, True, False, False)
                End If
                ' The leading flags True, False, False select the professional enrollment shape,
                ' matching the flags given to the code builder above. FK_AnoTurma fills both year
                ' arguments. The professional classifications and absences fill their slots while
                ' the other list slots receive Nothing. The code chosen above replaces the
                ' record's own class code.
                Dim Matricula As XElement = Me.Matricula(True, False, False, Aluno.FK_AnoTurma, Aluno.FK_AnoTurma, Aluno.PK_Matricula, Aluno.PK_Turma, CodigoTurmaMISI, Aluno.Codigo_Escola, Aluno.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, Aluno.Trabalhador_Estudante, Aluno.Escalao_ASE, Aluno.Aluno_Deficiente, Aluno.Despacho_502005, Aluno.Cod_CursoME, Aluno.Curriculo_Alternativo, ListaClassificacoesProfissional, Nothing, Nothing, ListaFaltasProfissional, Nothing, Aluno.Aluno_PIEF, ListaTurmaAgrupadasMISI_Prof, EscolaAcores, Aluno.reduzTurma, Aluno.aec)
                ' Criar Outra Informação
                Dim OutraInformacao As XElement = Me.OutraInformacao(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, Aluno.Escalao_EIniciativas, Aluno.Escalao_AbonoFamilia, Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, Aluno.NumUnicoAluno)
                ' Criar Elemento Aluno
                ListaAlunos.Add(Me.Raiz(Aluno.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, EncEducacao, Matricula, OutraInformacao))
            Next
        End If

        ' Adicionar Recorrentes
        ' ======================

        If ListaAlunosRecorrente IsNot Nothing Then
            ' Recurrent students never have their class code rebuilt. CodigoTurma_Misi goes
            ' straight into Matricula even though the recurrent grouped dictionary is still passed
            ' along.
            For Each Aluno As InovarServices.DALDTOs.DTODadosAlunoMISI In ListaAlunosRecorrente
                ' Criar Identificacao
                Dim Identificacao As XElement = Me.Identificacao(Aluno.Nome_Aluno, Aluno.Tipo_Identificacao, Aluno.Numero_Identificacao, CDate(IIf(Aluno.Data_Nascimento = "", Date.Now, Aluno.Data_Nascimento)), Aluno.Nacionalidade_Aluno, Aluno.Naturalidade_Aluno, Aluno.Sexo_Aluno)
                ' Criar Contacto
                Dim Contacto As XElement = Me.Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, Aluno.Telefone_Aluno, Aluno.Email_Aluno)
                ' Criar Pai
                Dim Pai As XElement = Nothing
                If Aluno.Tem_Pai = True Then
                    Pai = Me.Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)
                End If
                ' Criar Mãe
                Dim Mae As XElement = Nothing
                If Aluno.Tem_Mae = True Then
                    Mae = Me.Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)
                End If
                ' Criar Encarregado de Educaçao
                Dim EncEducacao As XElement = Me.EncarregadoEducacao2122(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE, Aluno.nomeEE, Aluno.tipoBIEE, Aluno.digitoControloBIEE, Aluno.BIEE, Aluno.dataNascimentoEE, Aluno.sexoEE, Aluno.nifEE, Aluno.moradaEE, Aluno.cpCompletoEE, Aluno.codFreguesiaEE, Aluno.codConcelhoEE, Aluno.codDistritoEE, Aluno.telefoneEE, Aluno.emailEE)

                ' Criar Matricula
                Dim Matricula As XElement = Me.Matricula(False, True, False, Aluno.FK_AnoTurma, Aluno.FK_AnoTurma, Aluno.PK_Matricula, Aluno.PK_Turma, Aluno.CodigoTurma_Misi, Aluno.Codigo_Escola, Aluno.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, Aluno.Trabalhador_Estudante, Aluno.Escalao_ASE, Aluno.Aluno_Deficiente, Aluno.Despacho_502005, Aluno.Cod_CursoME, Aluno.Curriculo_Alternativo, ListaClassificacoesRecorrente, Nothing, Nothing, Nothing, ListaFaltasRecorrente, Aluno.Aluno_PIEF, ListaTurmaAgrupadasMISI_Rec, EscolaAcores, Aluno.reduzTurma, Aluno.aec)
                ' Criar Outra Informação
                Dim OutraInformacao As XElement = Me.OutraInformacao(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, Aluno.Escalao_EIniciativas, Aluno.Escalao_AbonoFamilia, Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, Aluno.NumUnicoAluno)
                ' Criar Elemento Aluno
                ListaAlunos.Add(Me.Raiz(Aluno.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, EncEducacao, Matricula, OutraInformacao))
            Next
        End If

        ' Adicionar Decreto Lei 357
        ' =============================
        If ListaAlunosDecLei357 IsNot Nothing Then
            ' Computed once for the whole group as a day-month-year string. For example,
            ' AnoLectivo 2023 gives "20-08-2023", and every Decreto Lei 357 enrollment receives
            ' the same state-change date.
            Dim DataAlteracaoEstado As String = "20-08-" & AnoLectivo

            ' Identification, contact and parent fragments are built as in the other loops. The
            ' enrollment comes from Matricula_DecLei357, which takes only the moment, school,
            ' year, keys, class code, maximum date and state-change date, with no classifications
            ' or absences. OutraInformacaoEFA drops the two benefit-tier fields passed by
            ' OutraInformacao.
            For Each Aluno As InovarServices.DALDTOs.DTODadosAlunoMISI In ListaAlunosDecLei357
                'Criar Identificacao
                Dim Identificacao As XElement = Me.Identificacao(Aluno.Nome_Aluno, Aluno.Tipo_Identificacao, Aluno.Numero_Identificacao, CDate(IIf(Aluno.Data_Nascimento = "", Date.Now, Aluno.Data_Nascimento)), Aluno.Nacionalidade_Aluno, Aluno.Naturalidade_Aluno, Aluno.Sexo_Aluno)
                'Criar Contacto
                Dim Contacto As XElement = Me.Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, Aluno.Telefone_Aluno, Aluno.Email_Aluno)
                'Criar Pai
                Dim Pai As XElement = Nothing
                If Aluno.Tem_Pai = True Then
                    Pai = Me.Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)
                End If
                'Criar Mae
                Dim Mae As XElement = Nothing
                If Aluno.Tem_Mae = True Then
                    Mae = Me.Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)
                End If
                'Criar Encarregado de Educaçao
                Dim EncEducacao As XElement = Me.EncarregadoEducacao2122(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE, Aluno.nomeEE, Aluno.tipoBIEE, Aluno.digitoControloBIEE, Aluno.BIEE, Aluno.dataNascimentoEE, Aluno.sexoEE, Aluno.nifEE, Aluno.moradaEE, Aluno.cpCompletoEE, Aluno.codFreguesiaEE, Aluno.codConcelhoEE, Aluno.codDistritoEE, Aluno.telefoneEE, Aluno.emailEE)

                'Criar Matricula
                Dim Matricula As XElement = Me.Matricula_DecLei357(MomentoExportacao, Aluno.Codigo_Escola, AnoLectivo, Aluno.PK_Matricula, Aluno.PK_Turma, Aluno.CodigoTurma_Misi, DataMaxima, DataAlteracaoEstado)

                'Criar Outra Informação
                Dim OutraInformacao As XElement = Me.OutraInformacaoEFA(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, Aluno.NumUnicoAluno)

                'Criar Elemento Aluno
                ListaAlunos.Add(Me.Raiz(Aluno.ID_MatriculaMISI, Identificacao, Contacto, Pai, Mae, EncEducacao, Matricula, OutraInformacao))
            Next
        End If

        ' Elements appear in insertion order: every professional student, then every recurrent
        ' one, then every Decreto Lei 357 one, each group in the order of its input list.
        Return ListaAlunos
    End Function


End Class
