' Builds the student part of the MISI export as XML for one school year. DadosAlunos walks up to
' four student lists in a fixed order: professional, recurrent, EFA and DecLei357. For each
' student it puts together identification, contact, parent, guardian, enrollment and
' extra-information elements. It wraps them into one Aluno element through Raiz. Contacto
' normalises phone, email and postal code before writing the residence block. Raiz_0M builds a
' reduced Aluno element that holds only identification, enrollment and extras.
Imports ExportacaoMISI.Utils

Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Xml.Schema

Imports SubSonic

Imports InovarServices.GLOBAL_
Imports InovarServices.DALDTOs
Imports InovarServices.Utils

Imports InovarDal

Imports InovarRecorrenteDAL





Partial Public Class OldExport2425


    ''' <summary>
    ''' Returns one Aluno element per exported student, or per EFA student whose enrollment element
    ''' is not Nothing. Professional students come first, then recurrent, then EFA, then DecLei357,
    ''' so the output order follows the list order. Each list has its own enrollment builder and its
    ''' own classification, absence and grouped-class dictionaries. The unrelated dictionaries are
    ''' passed as Nothing in the slots the builder does not need.
    ''' </summary>
    Public Function DadosAlunos(ByVal IDEscola As Integer, ByVal AnoLectivo As Integer, ByVal MomentoExportacao As Integer, ByVal DataInicio As Date, _
                            ByVal DataFim As Date, ByVal DataMinimaMomentoExportacao As Date, ByVal DataMaxima As String, ByVal ListaAlunosEFA As List(Of DTODadosAlunoMISI), _
                             ByVal ListaAlunosProfissional As List(Of DTODadosAlunoMISI), ByVal ListaAlunosRecorrente As List(Of DTODadosAlunoMISI), _
                             ByVal ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), _
                             ByVal ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), _
                             ByVal ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI)), _
                             ByVal ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), _
                             ByVal ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)), _
                             ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), _
                             ByVal ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)), _
                             ByVal ListaAlunosDecLei357 As List(Of DTODadosAlunoMISI), _
                             ByVal ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)

        ' Collects the roots in the order students are visited; the caller receives this list as
        ' is.
        Dim ListaRaizes As New List(Of XElement)
        Dim esc As New InovarDal.DALIDENT.Escola(IDEscola)
        ' The flag is true only when the school's Fk_Dre equals 6. It is computed once and handed
        ' to every Matricula call below.
        Dim EscolaAcores As Boolean = (esc.Fk_Dre = 6)

        ' A Nothing list is skipped entirely. When this list is present,
        ' ListaTurmaAgrupadasMISI_Prof must not be Nothing, because ContainsKey is called on it
        ' for every student.
        If Not (ListaAlunosProfissional Is Nothing) Then
            For Each Aluno In ListaAlunosProfissional
                ' An empty birth date is replaced by the current date and time. IIf evaluates both
                ' branches and returns Object, which is then converted to the parameter type of
                ' Identificacao.
                Dim identificacaoAluno As XElement = Identificacao(Aluno.Nome_Aluno, Aluno.Tipo_Identificacao, Aluno.Numero_Identificacao, IIf(Aluno.Data_Nascimento = "", System.DateTime.Now, Aluno.Data_Nascimento), Aluno.Nacionalidade_Aluno, Aluno.Naturalidade_Aluno, Aluno.Sexo_Aluno)
                Dim contactoAluno As XElement = Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, Aluno.Telefone_Aluno, Aluno.Email_Aluno)
                Dim paiAluno As XElement = Nothing
                Dim maeAluno As XElement = Nothing
                Dim EE As XElement = Nothing

                ' The father and mother elements stay Nothing unless their flags are set. Raiz's
                ' XML literal ignores Nothing content, so a missing parent simply produces no
                ' child inside Filiacao.
                If Aluno.Tem_Pai Then
                    paiAluno = Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)
                End If
                If Aluno.Tem_Mae Then
                    maeAluno = Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)
                End If
                ' Guardian codes 1 and 2 use the overload that takes only the code. Any other code
                ' passes the guardian's own naturality, nationality, education, profession and
                ' employment.
                If (Aluno.Codigo_EE = 1) Or (Aluno.Codigo_EE = 2) Then
                    EE = Me.EncarregadoEducacao(Aluno.Codigo_EE)
                Else
                    EE = Me.EncarregadoEducacao(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE)
                End If

                ' Defaults to the class code stored on the student; it is replaced below only when
                ' the class belongs to a grouped class.
                Dim CodigoTurmaMisi As String = Aluno.CodigoTurma_Misi

                ' Each entry of the grouped-class dictionary is keyed by the student's class and
                ' must hold at least three strings. The first two must convert with CInt, or an
                ' exception is thrown. Only the first, the grouped class ID, affects the output.
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(Aluno.PK_Turma) Then
                    Dim IDTurmaAgrupada As Integer = CInt(ListaTurmaAgrupadasMISI_Prof(Aluno.PK_Turma)(0))
                    Dim _length As Integer = CInt(ListaTurmaAgrupadasMISI_Prof(Aluno.PK_Turma)(1))
                    Dim _charToAdd As String = ListaTurmaAgrupadasMISI_Prof(Aluno.PK_Turma)(2)

                    ' The MISI code is rebuilt from the grouped class ID with the flags True,
                    ' False, False, the same combination passed to Matricula for professional
                    ' students.
                    CodigoTurmaMisi = ServicoMISI.ConstroiCodigoTurmaParaMISI(AnoLectivo, IDTurmaAgrupada, True, False, False)
                End If

                ' The leading True, False, False marks a professional enrollment. FK_AnoTurma is
                ' passed twice. Professional classifications and absences go into their slots,
                ' while the recurrent absence slot is Nothing.
                Dim matriculaAluno As XElement = Matricula(True, False, False, Aluno.FK_AnoTurma, Aluno.FK_AnoTurma, Aluno.PK_Matricula, Aluno.PK_Turma, CodigoTurmaMisi, Aluno.Codigo_Escola, Aluno.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, Aluno.Trabalhador_Estudante, Aluno.Escalao_ASE, Aluno.Aluno_Deficiente, Aluno.Despacho_502005, Aluno.Cod_CursoME, Aluno.Curriculo_Alternativo, ListaClassificacoesProfissional, Nothing, Nothing, ListaFaltasProfissional, Nothing, Aluno.Aluno_PIEF, ListaTurmaAgrupadasMISI_Prof, EscolaAcores, Aluno.reduzTurma, Aluno.aec)
                Dim extras As XElement = OutraInformacao(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, Aluno.Escalao_EIniciativas, Aluno.Escalao_AbonoFamilia, Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, Aluno.NumUnicoAluno)

                ' The student's MISI enrollment ID decides in Raiz whether the NumerAl attribute
                ' is written.
                ListaRaizes.Add(Raiz(Aluno.ID_MatriculaMISI, identificacaoAluno, contactoAluno, paiAluno, maeAluno, EE, matriculaAluno, extras))
            Next
        End If
        ' Recurrent students follow the same element assembly as professional ones. They have no
        ' grouped-class rewrite here, so CodigoTurma_Misi is used unchanged.
        If Not (ListaAlunosRecorrente Is Nothing) Then
            For Each Aluno In ListaAlunosRecorrente
                Dim identificacaoAluno As XElement = Identificacao(Aluno.Nome_Aluno, Aluno.Tipo_Identificacao, Aluno.Numero_Identificacao, IIf(Aluno.Data_Nascimento = "", System.DateTime.Now, Aluno.Data_Nascimento), Aluno.Nacionalidade_Aluno, Aluno.Naturalidade_Aluno, Aluno.Sexo_Aluno)
                Dim contactoAluno As XElement = Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, Aluno.Telefone_Aluno, Aluno.Email_Aluno)
                Dim paiAluno As XElement = Nothing
                Dim maeAluno As XElement = Nothing
                Dim EE As XElement = Nothing

                If Aluno.Tem_Pai Then
                    paiAluno = Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)
                End If
                If Aluno.Tem_Mae Then
                    maeAluno = Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)
                End If
                If (Aluno.Codigo_EE = 1) Or (Aluno.Codigo_EE = 2) Then
                    EE = Me.EncarregadoEducacao(Aluno.Codigo_EE)
                Else
                    EE = Me.EncarregadoEducacao(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE)
                End If

                ' The flags False, True, False mark a recurrent enrollment. Recurrent absences go
                ' into the slot after the professional one, and ListaTurmaAgrupadasMISI_Rec is
                ' handed to Matricula instead of the professional dictionary.
                Dim matriculaAluno As XElement = Matricula(False, True, False, Aluno.FK_AnoTurma, Aluno.FK_AnoTurma, Aluno.PK_Matricula, Aluno.PK_Turma, Aluno.CodigoTurma_Misi, Aluno.Codigo_Escola, Aluno.PK_Aluno, AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, Aluno.Trabalhador_Estudante, Aluno.Escalao_ASE, Aluno.Aluno_Deficiente, Aluno.Despacho_502005, Aluno.Cod_CursoME, Aluno.Curriculo_Alternativo, ListaClassificacoesRecorrente, Nothing, Nothing, Nothing, ListaFaltasRecorrente, Aluno.Aluno_PIEF, ListaTurmaAgrupadasMISI_Rec, EscolaAcores, Aluno.reduzTurma, Aluno.aec)
                Dim extras As XElement = OutraInformacao(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, Aluno.Escalao_EIniciativas, Aluno.Escalao_AbonoFamilia, Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, Aluno.NumUnicoAluno)

                ListaRaizes.Add(Raiz(Aluno.ID_MatriculaMISI, identificacaoAluno, contactoAluno, paiAluno, maeAluno, EE, matriculaAluno, extras))
            Next
        End If

        If Not (ListaAlunosEFA Is Nothing) Then
            ' The end date is built as a dd-MM-yyyy style string from the school year, for example
            ' AnoLectivo 2025 gives "20-08-2025". The same string is used for every EFA student.
            Dim DataTerminoTurma As String = "20-08-" & AnoLectivo

            For Each Aluno In ListaAlunosEFA
                Dim identificacaoAluno As XElement = Identificacao(Aluno.Nome_Aluno, Aluno.Tipo_Identificacao, Aluno.Numero_Identificacao, IIf(Aluno.Data_Nascimento = "", System.DateTime.Now, Aluno.Data_Nascimento), Aluno.Nacionalidade_Aluno, Aluno.Naturalidade_Aluno, Aluno.Sexo_Aluno)
                Dim contactoAluno As XElement = Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, Aluno.Telefone_Aluno, Aluno.Email_Aluno)
                Dim paiAluno As XElement = Nothing
                Dim maeAluno As XElement = Nothing
                Dim EE As XElement = Nothing

                If Aluno.Tem_Pai Then
                    paiAluno = Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)
                End If
                If Aluno.Tem_Mae Then
                    maeAluno = Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)
                End If
                If (Aluno.Codigo_EE = 1) Or (Aluno.Codigo_EE = 2) Then
                    EE = Me.EncarregadoEducacao(Aluno.Codigo_EE)
                Else
                    EE = Me.EncarregadoEducacao(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE)
                End If

                ' Matricula_EFA receives the earliest date of the export moment and the
                ' per-student discipline dictionary instead of classifications and absences.
                Dim matriculaAluno As XElement = Matricula_EFA(MomentoExportacao, AnoLectivo, Aluno.PK_Matricula, Aluno.PK_Turma, Aluno.CodigoTurma_Misi, Aluno.Codigo_Escola, Aluno.PK_Aluno, DataMaxima, DataTerminoTurma, DataMinimaMomentoExportacao, Aluno.Aluno_Deficiente, ListaDisciplinasAlunosEFA, Aluno.Escalao_ASE)
                ' A Nothing enrollment from Matricula_EFA drops the student entirely, so no Aluno
                ' element is produced for them.
                If Not (matriculaAluno Is Nothing) Then

                    ' The EFA variant of the extra information is built without the ASE initiative
                    ' and family allowance tier fields that OutraInformacao takes.
                    Dim extras As XElement = OutraInformacaoEFA(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, Aluno.NumUnicoAluno)

                    ListaRaizes.Add(Raiz(Aluno.ID_MatriculaMISI, identificacaoAluno, contactoAluno, paiAluno, maeAluno, EE, matriculaAluno, extras))
                End If
            Next
        End If
        ' DecLei357 students reuse the EFA end-date string. Unlike the EFA branch, their
        ' enrollment result is added without a Nothing check.
        If Not (ListaAlunosDecLei357 Is Nothing) Then
            Dim DataTerminoTurma As String = "20-08-" & AnoLectivo

            For Each Aluno In ListaAlunosDecLei357
                Dim identificacaoAluno As XElement = Identificacao(Aluno.Nome_Aluno, Aluno.Tipo_Identificacao, Aluno.Numero_Identificacao, IIf(Aluno.Data_Nascimento = "", System.DateTime.Now, Aluno.Data_Nascimento), Aluno.Nacionalidade_Aluno, Aluno.Naturalidade_Aluno, Aluno.Sexo_Aluno)
                Dim contactoAluno As XElement = Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, Aluno.Telefone_Aluno, Aluno.Email_Aluno)
                Dim paiAluno As XElement = Nothing

                If Aluno.Tem_Pai Then
                    paiAluno = Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)
                End If
                Dim maeAluno As XElement = Nothing
                If Aluno.Tem_Mae Then
                    maeAluno = Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)
                End If
                Dim EE1 As XElement = Nothing

                ' The guardian is always built with the full-details overload here, whatever
                ' Codigo_EE holds, unlike the three branches above.
                EE1 = Me.EncarregadoEducacao(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE)

                ' Matricula_DecLei357 takes only identifiers, the class code and the two dates. No
                ' classification, absence or discipline dictionary reaches it.
                Dim matriculaAluno As XElement = Matricula_DecLei357(MomentoExportacao, Aluno.Codigo_Escola, AnoLectivo, Aluno.PK_Matricula, Aluno.PK_Turma, Aluno.CodigoTurma_Misi, DataMaxima, DataTerminoTurma)

                Dim extras As XElement = OutraInformacaoEFA(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, Aluno.NumUnicoAluno)

                ListaRaizes.Add(Raiz(Aluno.ID_MatriculaMISI, identificacaoAluno, contactoAluno, paiAluno, maeAluno, EE1, matriculaAluno, extras))
            Next
        End If

        ' If all four lists are Nothing or empty, an empty list is returned rather than Nothing.
        Return ListaRaizes
    End Function

    ''' <summary>
    ''' Builds one Aluno element in a fixed child order: identification, contact, Filiacao with
    ''' father, mother and guardian, enrollment, then extras. Any argument that is Nothing is left
    ''' out of the element rather than written as an empty tag.
    ''' </summary>
    Public Function Raiz(ByVal IDMatriculaMISI As String, ByVal identificacao As XElement, ByVal contacto As XElement, ByVal pai As XElement, ByVal mae As XElement, ByVal encarregadoEducacao As XElement, ByVal matricula As XElement, ByVal extras As XElement) As XElement
        Dim item As XElement = Nothing

        ' In VB string comparison Nothing equals "", so both a missing and an empty enrollment ID
        ' produce an Aluno without the NumerAl attribute.
        If IDMatriculaMISI = "" Then
            ' Filiacao is always written, even when father, mother and guardian are all Nothing,
            ' in which case it is empty.
            Dim identidade As XElement = <Aluno>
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
            item = identidade

        Else
            ' With a known enrollment ID the same structure is produced, carrying the ID in the
            ' NumerAl attribute.
            Dim identidade As XElement = <Aluno NumerAl=<%= IDMatriculaMISI %>>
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
            item = identidade

        End If


        Return item
    End Function

    ''' <summary>
    ''' Same attribute rule as Raiz, but the element holds only identification, enrollment and
    ''' extras, with no contact or Filiacao block.
    ''' </summary>
    Public Function Raiz_0M(ByVal IDMatriculaMISI As String, ByVal identificacao As XElement, ByVal matricula As XElement, ByVal extras As XElement) As XElement
        Dim item As XElement = Nothing

        If IDMatriculaMISI = "" Then
            Dim identidade As XElement = <Aluno>
                                                 <%= identificacao %>
                                                 <%= matricula %>
                                                 <%= extras %>
                                             </Aluno>
            item = identidade
        Else
            Dim identidade As XElement = <Aluno NumerAl=<%= IDMatriculaMISI %>>
                                                 <%= identificacao %>
                                                 <%= matricula %>
                                                 <%= extras %>
                                             </Aluno>
            item = identidade
        End If
        Return item
    End Function

    ''' <summary>
    ''' Produces the Contacto element with a Residencia block followed by exactly one Telefone and
    ''' one Email child. Phone and email always appear, with fallback values when the input is
    ''' unusable.
    ''' </summary>
    Public Function Contacto(ByVal morada As String, ByVal codigoPostalLocalidade As String, ByVal CodDistritoRes As String, ByVal CodConcelhoRes As String, ByVal CodFreguesiaRes As String, ByVal telefone As String, ByVal email As String) As XElement
        Dim _Telefone As XElement = Nothing
        Dim _Email As XElement = Nothing

        ' A phone is kept only if, after trimming, it is numeric and exactly 9 characters long.
        ' For example " 912345678 " becomes 912345678, while "91234" or an empty string becomes 0.
        If Not (Trim(telefone) = "") Then
            If (IsNumeric(Trim(telefone)) And Len(Trim(telefone)) = 9) Then
                Dim tel As XElement = <Telefone><%= Trim(telefone) %></Telefone>
                _Telefone = tel
            Else
                Dim tel As XElement = <Telefone>0</Telefone>
                _Telefone = tel
            End If
        Else
            Dim tel As XElement = <Telefone>0</Telefone>
            _Telefone = tel
        End If

        ' The emptiness test trims the email, but a non-empty email is written untrimmed. A blank
        ' email yields an empty Email element.
        If (Trim(email) = "") Then
            _Email = <Email/>
        Else
            Dim ema As XElement = <Email><%= email %></Email>
            _Email = ema
        End If
        ' SplitCP returns three parts that are used in order: the 4-digit block, the 3-digit block
        ' and the locality text.
        Dim res As Tuple(Of String, String, String) = EncEducacao2122.SplitCP(codigoPostalLocalidade)

        ' CP4 and CP3 are cut to at most 4 and 3 characters after trimming, so a first part of
        ' "12345" is written as "1234". The locality and the district, municipality and parish
        ' codes are copied unchanged.
        Dim contact As XElement = <Contacto>
                                          <Residencia>
                                              <Morada><%= morada %></Morada>
                                              <CodigoPostal>
                                                  <CP4><%= Left(Trim(res.Item1), 4) %></CP4>
                                                  <CP3><%= Left(Trim(res.Item2), 3) %></CP3>
                                                  <CPLocal><%= res.Item3 %></CPLocal>
                                              </CodigoPostal>
                                              <Freguesia><%= CodFreguesiaRes %></Freguesia>
                                              <Concelho><%= CodConcelhoRes %></Concelho>
                                              <Distrito><%= CodDistritoRes %></Distrito>
                                          </Residencia>
                                          <%= _Telefone %>
                                          <%= _Email %>
                                      </Contacto>
        Return contact
    End Function


End Class
