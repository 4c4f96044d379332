' Builds the per-student XML records of an export as a list of Aluno elements. DadosAlunos walks
' four optional student lists in a fixed order: professional, recurrent, EFA, then DecLei357. For
' each student it asks the partial class's helpers for identification, contact, father, mother,
' guardian, enrolment and extra-information elements. It then passes them to Raiz, which nests
' them under one Aluno element. Raiz_0M is a reduced root without contact or filiation. Contacto
' turns raw address, phone and email fields into a Contacto element.
Imports InovarDal
Imports InovarDal.Estruturas

Partial Public Class OldExport2324

    ''' <summary>
    ''' Each list argument may be Nothing, and its branch is then skipped. An empty list adds
    ''' nothing. The output keeps the order of the branches and, within each branch, the order of
    ''' its list. The grouped-class dictionaries are passed to Matricula, and the professional one
    ''' is also read directly, so it must be non-Nothing whenever ListaAlunosProfissional is.
    ''' </summary>
    Public Function DadosAlunos(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal MomentoExportacao As Integer, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal DataMinimaMomentoExportacao As Date, ByVal DataMaxima As String, ByVal ListaAlunosEFA As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI), ByVal ListaAlunosProfissional As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI), ByVal ListaAlunosRecorrente As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI), ByVal ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOClassificacoesMISI)), ByVal ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOClassificacoesMISI)), ByVal ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTODisciplinaProfessorTurmaMISI)), ByVal ListaFaltasProfissional As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOFaltasMISI)), ByVal ListaFaltasRecorrente As Dictionary(Of Integer, List(Of InovarServices.DALDTOs.DTOFaltasMISI)), ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), ByVal ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)), ByVal ListaAlunosDecLei357 As List(Of InovarServices.DALDTOs.DTODadosAlunoMISI), ByVal ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)
        Dim dadosAluno As New List(Of XElement)
        ' The school is loaded from IDEscola only to read Fk_Dre. EscolaAcores is True exactly
        ' when Fk_Dre equals 6, and that flag is forwarded to every Matricula call.
        Dim Escola As New DALIDENT.Escola(IDEscola)
        Dim EscolaAcores = (Escola.Fk_Dre = 6)
        Dim CodigoTurma As String
        Dim elIdentificacao As XElement
        Dim elContacto As XElement
        Dim elPai As XElement
        Dim elMae As XElement
        Dim elEncarregadoEducacao As XElement
        Dim elMatricula As XElement
        Dim extras As XElement
        Dim elRaiz As XElement

        If ListaAlunosProfissional IsNot Nothing Then
            For Each itemEle As InovarServices.DALDTOs.DTODadosAlunoMISI In ListaAlunosProfissional
                ' IIf evaluates both branches eagerly. When the birth date string is empty, the
                ' current date and time is passed instead, so the student still gets an
                ' identification element.
                elIdentificacao = Me.Identificacao(itemEle.Nome_Aluno, itemEle.Tipo_Identificacao, itemEle.Numero_Identificacao, IIf(itemEle.Data_Nascimento = "", Date.Now, itemEle.Data_Nascimento), itemEle.Nacionalidade_Aluno, itemEle.Naturalidade_Aluno, itemEle.Sexo_Aluno)
                elContacto = Me.Contacto(itemEle.Morada_Aluno, itemEle.Codigo_Postal, itemEle.Cod_DistritoResidencia, itemEle.Cod_ConcelhoResidencia, itemEle.Cod_FreguesiaResidencia, itemEle.Telefone_Aluno, itemEle.Email_Aluno)
                ' The parent elements are reset to Nothing on every iteration so that a student
                ' without a father or mother never inherits the previous student's element.
                ' Nothing content is simply omitted inside Raiz's Filiacao element.
                elPai = Nothing
                If itemEle.Tem_Pai Then
                    elPai = Me.Pai(itemEle.Naturalidade_Pai, itemEle.Nacionalidade_Pai, itemEle.Formacao_Pai, itemEle.Profissao_Pai, itemEle.Emprego_Pai)
                End If
                elMae = Nothing
                If itemEle.Tem_Mae Then
                    elMae = Me.Mae(itemEle.Naturalidade_Mae, itemEle.Nacionalidade_Mae, itemEle.Formacao_Mae, itemEle.Profissao_Mae, itemEle.Emprego_Mae)
                End If
                elEncarregadoEducacao = Nothing
                ' Codes 1 and 2 use the overload that takes only the code. Any other code sends
                ' the guardian's own naturality, nationality, education, profession and employment
                ' data.
                If (itemEle.Codigo_EE = 1) Or (itemEle.Codigo_EE = 2) Then
                    elEncarregadoEducacao = Me.EncarregadoEducacao(itemEle.Codigo_EE)
                Else
                    elEncarregadoEducacao = Me.EncarregadoEducacao(itemEle.Codigo_EE, itemEle.Naturalidade_EE, itemEle.Nacionalidade_EE, itemEle.Formacao_EE, itemEle.Profissao_EE, itemEle.Emprego_EE)
                End If
                ' The class code defaults to the student's own MISI class code and is replaced
                ' only when the class appears in the grouped-class map.
                CodigoTurma = itemEle.CodigoTurma_Misi
                ' ContainsKey throws if this dictionary is Nothing. Each value list must hold at
                ' least three entries, or the indexing below throws. Entry 0 is converted
                ' implicitly from String to Integer, so a non-numeric entry fails at runtime. For
                ' example, a first entry of "1234" makes 1234 the class ID passed to
                ' ConstroiCodigoTurmaParaMISI.
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(itemEle.PK_Turma) Then
                    Dim IDTurmaAgrupada As Integer = ListaTurmaAgrupadasMISI_Prof(itemEle.PK_Turma)(0)
                    Dim ModalidadeAux As Integer = ListaTurmaAgrupadasMISI_Prof(itemEle.PK_Turma)(1)
                    Dim LetraTurmaAux As String = ListaTurmaAgrupadasMISI_Prof(itemEle.PK_Turma)(2)
                    ' The rebuilt code uses the same True, False, False flag pattern that
                    ' Matricula receives for professional students just below.
                    CodigoTurma = Me.ServicoMISI.ConstroiCodigoTurmaParaMISI(AnoLectivo, IDTurmaAgrupada, True, False, False)
                End If

                ' The three leading flags are True, False, False here and False, True, False in
                ' the recurrent branch. FK_AnoTurma is passed twice. Classifications fill the
                ' first dictionary slot and professional absences the first absence slot; the
                ' recurrent branch puts its absences one slot later.
                elMatricula = Me.Matricula(True, False, False, itemEle.FK_AnoTurma, itemEle.FK_AnoTurma, itemEle.PK_Matricula, itemEle.PK_Turma, CodigoTurma, itemEle.Codigo_Escola, itemEle.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, itemEle.Trabalhador_Estudante, itemEle.Escalao_ASE, itemEle.Aluno_Deficiente, itemEle.Despacho_502005, itemEle.Cod_CursoME, itemEle.Curriculo_Alternativo, ListaClassificacoesProfissional, Nothing, Nothing, ListaFaltasProfissional, Nothing, itemEle.Aluno_PIEF, ListaTurmaAgrupadasMISI_Prof, EscolaAcores, itemEle.reduzTurma, itemEle.aec)
                extras = OutraInformacao(itemEle.Subsidio_SSCGA, itemEle.Numero_SSCGA, itemEle.Escalao_EIniciativas, itemEle.Escalao_AbonoFamilia, itemEle.Tem_Computador, itemEle.Tem_Internet, itemEle.NIF_Aluno, itemEle.SNS_Aluno, itemEle.NumUnicoAluno)
                elRaiz = Me.Raiz(itemEle.ID_MatriculaMISI, elIdentificacao, elContacto, elPai, elMae, elEncarregadoEducacao, elMatricula, extras)
                dadosAluno.Add(elRaiz)
            Next
        End If

        ' This branch mirrors the professional one except that the class code is never
        ' substituted; the recurrent grouped-class map is only forwarded to Matricula.
        If ListaAlunosRecorrente IsNot Nothing Then
            For Each itemEle As InovarServices.DALDTOs.DTODadosAlunoMISI In ListaAlunosRecorrente
                elIdentificacao = Me.Identificacao(itemEle.Nome_Aluno, itemEle.Tipo_Identificacao, itemEle.Numero_Identificacao, IIf(itemEle.Data_Nascimento = "", Date.Now, itemEle.Data_Nascimento), itemEle.Nacionalidade_Aluno, itemEle.Naturalidade_Aluno, itemEle.Sexo_Aluno)
                elContacto = Me.Contacto(itemEle.Morada_Aluno, itemEle.Codigo_Postal, itemEle.Cod_DistritoResidencia, itemEle.Cod_ConcelhoResidencia, itemEle.Cod_FreguesiaResidencia, itemEle.Telefone_Aluno, itemEle.Email_Aluno)
                elPai = Nothing
                If itemEle.Tem_Pai Then
                    elPai = Me.Pai(itemEle.Naturalidade_Pai, itemEle.Nacionalidade_Pai, itemEle.Formacao_Pai, itemEle.Profissao_Pai, itemEle.Emprego_Pai)
                End If
                elMae = Nothing
                If itemEle.Tem_Mae Then
                    elMae = Me.Mae(itemEle.Naturalidade_Mae, itemEle.Nacionalidade_Mae, itemEle.Formacao_Mae, itemEle.Profissao_Mae, itemEle.Emprego_Mae)
                End If
                elEncarregadoEducacao = Nothing
                If (itemEle.Codigo_EE = 1) Or (itemEle.Codigo_EE = 2) Then
                    elEncarregadoEducacao = Me.EncarregadoEducacao(itemEle.Codigo_EE)
                Else
                    elEncarregadoEducacao = Me.EncarregadoEducacao(itemEle.Codigo_EE, itemEle.Naturalidade_EE, itemEle.Nacionalidade_EE, itemEle.Formacao_EE, itemEle.Profissao_EE, itemEle.Emprego_EE)
                End If
                ' Recurrent classifications and absences go in the positions matching the False,
                ' True, False flags, and the other dictionary slots are Nothing.
                elMatricula = Me.Matricula(False, True, False, itemEle.FK_AnoTurma, itemEle.FK_AnoTurma, itemEle.PK_Matricula, itemEle.PK_Turma, itemEle.CodigoTurma_Misi, itemEle.Codigo_Escola, itemEle.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, itemEle.Trabalhador_Estudante, itemEle.Escalao_ASE, itemEle.Aluno_Deficiente, itemEle.Despacho_502005, itemEle.Cod_CursoME, itemEle.Curriculo_Alternativo, ListaClassificacoesRecorrente, Nothing, Nothing, Nothing, ListaFaltasRecorrente, itemEle.Aluno_PIEF, ListaTurmaAgrupadasMISI_Rec, EscolaAcores, itemEle.reduzTurma, itemEle.aec)
                extras = OutraInformacao(itemEle.Subsidio_SSCGA, itemEle.Numero_SSCGA, itemEle.Escalao_EIniciativas, itemEle.Escalao_AbonoFamilia, itemEle.Tem_Computador, itemEle.Tem_Internet, itemEle.NIF_Aluno, itemEle.SNS_Aluno, itemEle.NumUnicoAluno)
                elRaiz = Me.Raiz(itemEle.ID_MatriculaMISI, elIdentificacao, elContacto, elPai, elMae, elEncarregadoEducacao, elMatricula, extras)
                dadosAluno.Add(elRaiz)
            Next
        End If

        If ListaAlunosEFA IsNot Nothing Then
            ' The default date is built as a day-month-year string from the school year, so
            ' AnoLectivo 2023 gives "20-08-2023". It is passed on to Matricula_EFA as text, not as
            ' a Date.
            Dim DataDefault As String = "20-08-" & AnoLectivo
            For Each itemEle As InovarServices.DALDTOs.DTODadosAlunoMISI In ListaAlunosEFA
                elIdentificacao = Me.Identificacao(itemEle.Nome_Aluno, itemEle.Tipo_Identificacao, itemEle.Numero_Identificacao, IIf(itemEle.Data_Nascimento = "", Date.Now, itemEle.Data_Nascimento), itemEle.Nacionalidade_Aluno, itemEle.Naturalidade_Aluno, itemEle.Sexo_Aluno)
                elContacto = Me.Contacto(itemEle.Morada_Aluno, itemEle.Codigo_Postal, itemEle.Cod_DistritoResidencia, itemEle.Cod_ConcelhoResidencia, itemEle.Cod_FreguesiaResidencia, itemEle.Telefone_Aluno, itemEle.Email_Aluno)
                elPai = Nothing
                If itemEle.Tem_Pai Then
                    elPai = Me.Pai(itemEle.Naturalidade_Pai, itemEle.Nacionalidade_Pai, itemEle.Formacao_Pai, itemEle.Profissao_Pai, itemEle.Emprego_Pai)
                End If
                elMae = Nothing
                If itemEle.Tem_Mae Then
                    elMae = Me.Mae(itemEle.Naturalidade_Mae, itemEle.Nacionalidade_Mae, itemEle.Formacao_Mae, itemEle.Profissao_Mae, itemEle.Emprego_Mae)
                End If
                elEncarregadoEducacao = Nothing
                If (itemEle.Codigo_EE = 1) Or (itemEle.Codigo_EE = 2) Then
                    elEncarregadoEducacao = Me.EncarregadoEducacao(itemEle.Codigo_EE)
                Else
                    elEncarregadoEducacao = Me.EncarregadoEducacao(itemEle.Codigo_EE, itemEle.Naturalidade_EE, itemEle.Nacionalidade_EE, itemEle.Formacao_EE, itemEle.Profissao_EE, itemEle.Emprego_EE)
                End If
                ' EFA enrolment is built by a separate helper that takes the discipline map and
                ' the earliest date of the export moment instead of classifications and absences.
                elMatricula = Matricula_EFA(MomentoExportacao, AnoLectivo, itemEle.PK_Matricula, itemEle.PK_Turma, itemEle.CodigoTurma_Misi, itemEle.Codigo_Escola, itemEle.PK_Aluno, DataMaxima, DataDefault, DataMinimaMomentoExportacao, itemEle.Aluno_Deficiente, ListaDisciplinasAlunosEFA, itemEle.Escalao_ASE)
                ' A Nothing enrolment drops the whole student from the output, so EFA students for
                ' whom Matricula_EFA returns Nothing produce no Aluno element at all.
                If elMatricula IsNot Nothing Then
                    ' The EFA variant of the extra information receives no school-support or
                    ' family-allowance bracket fields, unlike OutraInformacao.
                    extras = OutraInformacaoEFA(itemEle.Subsidio_SSCGA, itemEle.Numero_SSCGA, itemEle.Tem_Computador, itemEle.Tem_Internet, itemEle.NIF_Aluno, itemEle.SNS_Aluno, itemEle.NumUnicoAluno)
                    elRaiz = Me.Raiz(itemEle.ID_MatriculaMISI, elIdentificacao, elContacto, elPai, elMae, elEncarregadoEducacao, elMatricula, extras)
                    dadosAluno.Add(elRaiz)
                End If
            Next
        End If

        ' DecLei357 students build their default date the same way as EFA students, but every
        ' student is added without any check on the enrolment result.
        If ListaAlunosDecLei357 IsNot Nothing Then
            Dim DataDefault As String = "20-08-" & AnoLectivo
            For Each itemEle As InovarServices.DALDTOs.DTODadosAlunoMISI In ListaAlunosDecLei357
                elIdentificacao = Me.Identificacao(itemEle.Nome_Aluno, itemEle.Tipo_Identificacao, itemEle.Numero_Identificacao, IIf(itemEle.Data_Nascimento = "", Date.Now, itemEle.Data_Nascimento), itemEle.Nacionalidade_Aluno, itemEle.Naturalidade_Aluno, itemEle.Sexo_Aluno)
                elContacto = Me.Contacto(itemEle.Morada_Aluno, itemEle.Codigo_Postal, itemEle.Cod_DistritoResidencia, itemEle.Cod_ConcelhoResidencia, itemEle.Cod_FreguesiaResidencia, itemEle.Telefone_Aluno, itemEle.Email_Aluno)
                elPai = Nothing
                If itemEle.Tem_Pai Then
                    elPai = Me.Pai(itemEle.Naturalidade_Pai, itemEle.Nacionalidade_Pai, itemEle.Formacao_Pai, itemEle.Profissao_Pai, itemEle.Emprego_Pai)
                End If
                elMae = Nothing
                If itemEle.Tem_Mae Then
                    elMae = Me.Mae(itemEle.Naturalidade_Mae, itemEle.Nacionalidade_Mae, itemEle.Formacao_Mae, itemEle.Profissao_Mae, itemEle.Emprego_Mae)
                End If
                elEncarregadoEducacao = Nothing
                ' Unlike the other three branches, this one always uses the full guardian
                ' overload, even when the code is 1 or 2.
                elEncarregadoEducacao = Me.EncarregadoEducacao(itemEle.Codigo_EE, itemEle.Naturalidade_EE, itemEle.Nacionalidade_EE, itemEle.Formacao_EE, itemEle.Profissao_EE, itemEle.Emprego_EE)
                elMatricula = Matricula_DecLei357(MomentoExportacao, itemEle.Codigo_Escola, AnoLectivo, itemEle.PK_Matricula, itemEle.PK_Turma, itemEle.CodigoTurma_Misi, DataMaxima, DataDefault)
                extras = OutraInformacaoEFA(itemEle.Subsidio_SSCGA, itemEle.Numero_SSCGA, itemEle.Tem_Computador, itemEle.Tem_Internet, itemEle.NIF_Aluno, itemEle.SNS_Aluno, itemEle.NumUnicoAluno)
                elRaiz = Me.Raiz(itemEle.ID_MatriculaMISI, elIdentificacao, elContacto, elPai, elMae, elEncarregadoEducacao, elMatricula, extras)
                dadosAluno.Add(elRaiz)
            Next
        End If
        Return dadosAluno
    End Function

    ''' <summary>
    ''' All element arguments may be Nothing, and VB XML literals skip Nothing embedded content. The
    ''' Filiacao element is always written, though, and ends up empty when father, mother and
    ''' guardian are all Nothing.
    ''' </summary>
    Public Function Raiz(ByVal IDMatriculaMISI As String, ByVal identificacao As XElement, ByVal contacto As XElement, ByVal pai As XElement, ByVal mae As XElement, ByVal encarregadoEducacao As XElement, ByVal matricula As XElement, ByVal extras As XElement) As XElement
        Dim RaizAluno As XElement = Nothing
        ' In VB, comparing Nothing with "" is True, so a missing or empty MISI enrolment ID yields
        ' an Aluno element with no NumerAl attribute. Any other value is written into that
        ' attribute verbatim.
        If IDMatriculaMISI = "" Then
            RaizAluno = <Aluno>
                            <%= identificacao %>
                            <%= contacto %>
                            <Filiacao>
                                <%= pai %>
                                <%= mae %>
                                <%= encarregadoEducacao %>
                            </Filiacao>
                            <%= matricula %>
                            <%= extras %>
                        </Aluno>
        Else
            RaizAluno = <Aluno NumerAl=<%= IDMatriculaMISI %>>
                            <%= identificacao %>
                            <%= contacto %>
                            <Filiacao>
                                <%= pai %>
                                <%= mae %>
                                <%= encarregadoEducacao %>
                            </Filiacao>
                            <%= matricula %>
                            <%= extras %>
                        </Aluno>
        End If
        Return RaizAluno
    End Function

    ''' <summary>
    ''' The root has the same attribute rule as Raiz but holds only identification, enrolment and
    ''' extras, in that order.
    ''' </summary>
    Public Function Raiz_0M(ByVal IDMatriculaMISI As String, ByVal identificacao As XElement, ByVal matricula As XElement, ByVal extras As XElement) As XElement
        Dim RaizAluno As XElement = Nothing
        If IDMatriculaMISI = "" Then
            RaizAluno = <Aluno>
                            <%= identificacao %>
                            <%= matricula %>
                            <%= extras %>
                        </Aluno>
        Else
            RaizAluno = <Aluno NumerAl=<%= IDMatriculaMISI %>>
                            <%= identificacao %>
                            <%= matricula %>
                            <%= extras %>
                        </Aluno>
        End If
        Return RaizAluno
    End Function

    Public Function Contacto(ByVal morada As String, ByVal codigoPostalLocalidade As String, ByVal CodDistritoRes As String, ByVal CodConcelhoRes As String, ByVal CodFreguesiaRes As String, ByVal telefone As String, ByVal email As String) As XElement
        Dim tele As XElement = Nothing
        Dim mail As XElement = Nothing
        ' Microsoft.VisualBasic.Trim returns an empty string for Nothing, so a missing phone also
        ' falls through to the "0" placeholder.
        If Trim(telefone) <> "" Then
            ' The trimmed phone must pass IsNumeric and be exactly nine characters long. "
            ' 912345678 " becomes "912345678", while an eight-digit number gives 0. IsNumeric also
            ' accepts forms such as decimals, so a nine-character value like "12345.678" passes.
            ' And evaluates both checks.
            If IsNumeric(Trim(telefone)) And Len(Trim(telefone)) = 9 Then
                tele = <Telefone><%= Trim(telefone) %></Telefone>
            Else
                tele = <Telefone>0</Telefone>
            End If
        Else
            tele = <Telefone>0</Telefone>
        End If
        ' Blank or whitespace-only email produces an empty Email element, so the element is always
        ' present. Non-blank email is written untrimmed.
        If Trim(email) = "" Then
            mail = <Email></Email>
        Else
            mail = <Email><%= email %></Email>
        End If

        ' The combined postal code and locality text is split by the shared helper into three
        ' parts: the first two are postal code segments and the third is the locality.
        Dim codigoPostalLocal As Tuple(Of String, String, String) = EncEducacao2122.SplitCP(codigoPostalLocalidade)

        ' Element order inside Residencia is fixed by this literal. CP4 and CP3 are trimmed and
        ' cut to at most 4 and 3 characters, so "12345" gives CP4 "1234" and a shorter value is
        ' kept whole. The locality is written as returned by the helper.
        Dim xmlContacto As XElement = <Contacto>
                                          <Residencia>
                                              <Morada><%= morada %></Morada>
                                              <CodigoPostal>
                                                  <CP4><%= Microsoft.VisualBasic.Left(Trim(codigoPostalLocal.Item1), 4) %></CP4>
                                                  <CP3><%= Microsoft.VisualBasic.Left(Trim(codigoPostalLocal.Item2), 3) %></CP3>
                                                  <CPLocal><%= codigoPostalLocal.Item3 %></CPLocal>
                                              </CodigoPostal>
                                              <Freguesia><%= CodFreguesiaRes %></Freguesia>
                                              <Concelho><%= CodConcelhoRes %></Concelho>
                                              <Distrito><%= CodDistritoRes %></Distrito>
                                          </Residencia>
                                          <%= tele %>
                                          <%= mail %>
                                      </Contacto>
        Return xmlContacto
    End Function

End Class
