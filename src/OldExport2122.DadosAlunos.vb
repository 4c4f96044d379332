' Builds the list of per-student Aluno XML elements for an export. DadosAlunos walks up to four
' student lists in a fixed order: professional, recurrent, EFA, then Dec Lei 357. For each student
' it builds identification, contact, parent, guardian, enrolment and extra-information elements
' and passes them to Raiz, which wraps them into a single Aluno element. The lookup dictionaries
' keyed by class or student are shared, read-only inputs that are handed on to the enrolment
' builders. Contacto normalises the phone number and splits the postal code with
' EncEducacao2122.SplitCP before assembling the Contacto element.
Imports InovarDatalayer
Imports InovarDLL
Imports InovarDLL.De
Imports InovarDLL.OpcoesMISI
Imports InovarDblib
Imports InovarDal
Imports InovarServices.GLOBAL_
Imports SubSonic
Imports InovarServices
Imports InovarServices.DALDTOs
Imports InovarServices.VW_WEBMISI
Imports System.Xml.Linq

Partial Public Class OldExport2122

#Region "Funcoes de exportacao dos alunos"

    ''' <summary>
    ''' Returns one Aluno element per exported student. A list passed as Nothing is skipped, so that
    ''' track adds no elements. When ListaAlunosProfissional is not Nothing,
    ''' ListaTurmaAgrupadasMISI_Prof must also be supplied, because ContainsKey is called on it for
    ''' every professional student. The order of the result follows the order of the four loops and
    ''' of each input list.
    ''' </summary>
    Public Function DadosAlunos(IDEscola As Integer, AnoLectivo As Integer, MomentoExportacao As Integer, _
     DataInicio As Date, DataFim As Date, DataMinimaMomentoExportacao As Date, DataMaxima As String, _
     ListaAlunosEFA As List(Of DTODadosAlunoMISI), ListaAlunosProfissional As List(Of DTODadosAlunoMISI), _
     ListaAlunosRecorrente As List(Of DTODadosAlunoMISI), _
     ListaClassificacoesProfissional As Generic.Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), _
     ListaClassificacoesRecorrente As Generic.Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), _
     ListaDisciplinasAlunosEFA As Generic.Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI)), _
     ListaFaltasProfissional As Generic.Dictionary(Of Integer, List(Of DTOFaltasMISI)), _
     ListaFaltasRecorrente As Generic.Dictionary(Of Integer, List(Of DTOFaltasMISI)), _
     ListaTurmaAgrupadasMISI As Generic.Dictionary(Of Integer, Generic.List(Of String)), _
     ListaTurmaAgrupadasMISI_Prof As Generic.Dictionary(Of Integer, List(Of String)), _
     ListaAlunosDecLei357 As List(Of DTODadosAlunoMISI), _
     ListaTurmaAgrupadasMISI_Rec As Generic.Dictionary(Of Integer, Generic.List(Of String))) As List(Of XElement)

        ' Accumulates elements across all four tracks and is returned unchanged at the end.
        Dim ListaExportar As New List(Of XElement)

        Dim EscolaAcores As Boolean = False
        ' The flag is true only when the school's Fk_Dre equals 6. Only the professional and
        ' recurrent Matricula calls receive it; the EFA and Dec Lei 357 builders never see it.
        If New DALIDENT.Escola(IDEscola).Fk_Dre = 6 Then
            EscolaAcores = True
        End If

        'Alunos do Profissional
        If ListaAlunosProfissional IsNot Nothing Then
            For Each Aluno In ListaAlunosProfissional
                ' IIf evaluates both branches before choosing one. An empty Data_Nascimento is
                ' replaced by the current moment, so Identificacao always receives some date
                ' rather than an empty string.
                Dim identificacaoAluno As XElement = Identificacao(Aluno.Nome_Aluno, _
                         Aluno.Tipo_Identificacao, _
                         Aluno.Numero_Identificacao, _
                         IIf(Aluno.Data_Nascimento = "", Date.Now, Aluno.Data_Nascimento), _
                         Aluno.Nacionalidade_Aluno, _
                         Aluno.Naturalidade_Aluno, _
                         Aluno.Sexo_Aluno)

                ' Passes the raw residence, phone and email fields; Contacto below does the
                ' trimming and defaulting.
                Dim contactoAluno As XElement = Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, Aluno.Telefone_Aluno, Aluno.Email_Aluno)

                Dim paiAluno As XElement = Nothing
                ' If Tem_Pai is false, paiAluno stays Nothing, and the embedded expression in Raiz
                ' then adds no child under Filiacao.
                If Aluno.Tem_Pai Then paiAluno = Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)

                Dim maeAluno As XElement = Nothing
                If Aluno.Tem_Mae Then maeAluno = Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)

                Dim ee As XElement = Nothing
                ' Guardian codes 1 and 2 use the overload that takes only the code; any other code
                ' also passes the guardian's own origin, education and job fields.
                If Aluno.Codigo_EE = 1 Or Aluno.Codigo_EE = 2 Then
                    ee = EncarregadoEducacao(Aluno.Codigo_EE)
                Else
                    ee = EncarregadoEducacao(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE)
                End If

                ' Starts from the student's stored class code and replaces it only when the class
                ' appears in the grouped-class dictionary.
                Dim TurmaMISI As String = Aluno.CodigoTurma_Misi
                ' Each value list is read at indexes 0, 1 and 2, so it needs at least three
                ' entries. The first two must convert with CInt, or the export throws.
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(Aluno.PK_Turma) Then
                    Dim IDTurmaAgrupada As Integer = CInt(ListaTurmaAgrupadasMISI_Prof.Item(Aluno.PK_Turma)(0))
                    Dim CodigoCursoBase_Prof As Integer = CInt(ListaTurmaAgrupadasMISI_Prof.Item(Aluno.PK_Turma)(1))
                    Dim TurmaAgrupada_Prof As String = ListaTurmaAgrupadasMISI_Prof.Item(Aluno.PK_Turma)(2)
                    ' The grouped class id at index 0 is the only value used to rebuild the code.
                    ' Its three flags match the True, False, False that selects the professional
                    ' track in the Matricula call below.
                    TurmaMISI = ServicoMISI.ConstroiCodigoTurmaParaMISI(AnoLectivo, IDTurmaAgrupada, True, False, False)

                End If
                ' The first three booleans select the track. FK_AnoTurma is passed in two
                ' positions. The professional classifications and absences fill their own slots,
                ' while the recurrent and EFA slots get Nothing.
                Dim matriculaAluno As XElement = Matricula(True, False, False, Aluno.FK_AnoTurma, Aluno.FK_AnoTurma, _
                Aluno.PK_Matricula, Aluno.PK_Turma, TurmaMISI, Aluno.Codigo_Escola, Aluno.PK_Aluno, _
                AnoLectivo, MomentoExportacao, DataInicio, DataFim, DataMaxima, Aluno.Trabalhador_Estudante, _
                Aluno.Escalao_ASE, Aluno.Aluno_Deficiente, Aluno.Despacho_502005, Aluno.Cod_CursoME, _
                Aluno.Curriculo_Alternativo, ListaClassificacoesProfissional, Nothing, Nothing, _
                ListaFaltasProfissional, Nothing, Aluno.Aluno_PIEF, ListaTurmaAgrupadasMISI_Prof, EscolaAcores, _
                Aluno.reduzTurma, Aluno.aec)

                Dim outraInfo As XElement = OutraInformacao(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, _
                Aluno.Escalao_EIniciativas, Aluno.Escalao_AbonoFamilia, _
                Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, _
                Aluno.NumUnicoAluno)

                ' Raiz adds the NumerAl attribute only when ID_MatriculaMISI is non-empty.
                ListaExportar.Add(Raiz(Aluno.ID_MatriculaMISI, identificacaoAluno, contactoAluno, paiAluno, maeAluno, ee, matriculaAluno, outraInfo))

            Next
        End If

        'Alunos do Recorrente
        If ListaAlunosRecorrente IsNot Nothing Then
            ' Uses the same pattern as the professional loop, except that CodigoTurma_Misi is used
            ' as stored, with no grouped-class substitution here.
            For Each Aluno In ListaAlunosRecorrente

                Dim identificacaoAluno As XElement = Identificacao(Aluno.Nome_Aluno, _
                        Aluno.Tipo_Identificacao, _
                        Aluno.Numero_Identificacao, _
                        IIf(Aluno.Data_Nascimento = "", Date.Now, Aluno.Data_Nascimento), _
                        Aluno.Nacionalidade_Aluno, _
                        Aluno.Naturalidade_Aluno, _
                        Aluno.Sexo_Aluno)
                Dim contactoAluno As XElement = Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, Aluno.Telefone_Aluno, Aluno.Email_Aluno)
                Dim paiAluno As XElement = Nothing
                If Aluno.Tem_Pai Then paiAluno = Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)

                Dim maeAluno As XElement = Nothing
                If Aluno.Tem_Mae Then maeAluno = Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)

                Dim ee As XElement = Nothing
                If Aluno.Codigo_EE = 1 Or Aluno.Codigo_EE = 2 Then
                    ee = EncarregadoEducacao(Aluno.Codigo_EE)
                Else
                    ee = EncarregadoEducacao(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE)
                End If
                ' The flags False, True, False select the recurrent track. The recurrent absences
                ' go one slot later than the professional absences did, and
                ' ListaTurmaAgrupadasMISI_Rec is passed as the grouping dictionary.
                Dim matriculaAluno As XElement = Matricula(False, True, False, Aluno.FK_AnoTurma, Aluno.FK_AnoTurma, _
                 Aluno.PK_Matricula, Aluno.PK_Turma, Aluno.CodigoTurma_Misi, Aluno.Codigo_Escola, Aluno.PK_Aluno, AnoLectivo, _
                MomentoExportacao, DataInicio, DataFim, DataMaxima, Aluno.Trabalhador_Estudante, Aluno.Escalao_ASE, _
                Aluno.Aluno_Deficiente, Aluno.Despacho_502005, Aluno.Cod_CursoME, _
                Aluno.Curriculo_Alternativo, ListaClassificacoesRecorrente, Nothing, Nothing, Nothing, _
                ListaFaltasRecorrente, Aluno.Aluno_PIEF, ListaTurmaAgrupadasMISI_Rec, EscolaAcores, Aluno.reduzTurma, Aluno.aec)

                Dim outraInfo As XElement = OutraInformacao(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, _
                Aluno.Escalao_EIniciativas, Aluno.Escalao_AbonoFamilia, Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, _
                Aluno.NumUnicoAluno)

                ListaExportar.Add(Raiz(Aluno.ID_MatriculaMISI, identificacaoAluno, contactoAluno, paiAluno, maeAluno, ee, matriculaAluno, outraInfo))

            Next
        End If

        'Alunos do Ensino à Distancia
        If ListaAlunosEFA IsNot Nothing Then

            ' A day-month-year end date built as text. For example, AnoLectivo 2022 gives
            ' "20-08-2022". It is computed once and reused for every EFA student.
            Dim DataFimMomento As String = "20-08-" & AnoLectivo

            For Each Aluno In ListaAlunosEFA

                ' The identification, contact, parent and guardian steps repeat the professional
                ' logic exactly.
                Dim identificacaoAluno As XElement = Identificacao(Aluno.Nome_Aluno, _
                        Aluno.Tipo_Identificacao, _
                        Aluno.Numero_Identificacao, _
                        IIf(Aluno.Data_Nascimento = "", Date.Now, Aluno.Data_Nascimento), _
                        Aluno.Nacionalidade_Aluno, _
                        Aluno.Naturalidade_Aluno, _
                        Aluno.Sexo_Aluno)
                Dim contactoAluno As XElement = Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, Aluno.Telefone_Aluno, Aluno.Email_Aluno)

                Dim paiAluno As XElement = Nothing
                If Aluno.Tem_Pai Then paiAluno = Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)

                Dim maeAluno As XElement = Nothing
                If Aluno.Tem_Mae Then maeAluno = Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)

                Dim ee As XElement = Nothing
                If Aluno.Codigo_EE = 1 Or Aluno.Codigo_EE = 2 Then
                    ee = EncarregadoEducacao(Aluno.Codigo_EE)
                Else
                    ee = EncarregadoEducacao(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE)
                End If
                ' The EFA enrolment takes the per-student discipline dictionary instead of
                ' classifications and absences, and it also receives DataMinimaMomentoExportacao.
                Dim matriculaAluno As XElement = Matricula_EFA(MomentoExportacao, AnoLectivo, Aluno.PK_Matricula, Aluno.PK_Turma, Aluno.CodigoTurma_Misi, Aluno.Codigo_Escola, Aluno.PK_Aluno, DataMaxima, DataFimMomento, DataMinimaMomentoExportacao, Aluno.Aluno_Deficiente, ListaDisciplinasAlunosEFA, Aluno.Escalao_ASE)

                ' Matricula_EFA may return Nothing. In that case the student is left out of the
                ' export entirely, not exported without an enrolment.
                If matriculaAluno IsNot Nothing Then

                    ' The EFA variant of the extra information omits the two escalão fields used
                    ' for the professional and recurrent tracks.
                    Dim outraInfo As XElement = OutraInformacaoEFA(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, _
                    Aluno.NumUnicoAluno)

                    ListaExportar.Add(Raiz(Aluno.ID_MatriculaMISI, identificacaoAluno, contactoAluno, paiAluno, maeAluno, ee, matriculaAluno, outraInfo))
                End If

            Next
        End If

        ' Alunos do Dec Lei 357
        If ListaAlunosDecLei357 IsNot Nothing Then

            ' Builds the same end-date text as the EFA block, for example "20-08-2023" for
            ' AnoLectivo 2023.
            Dim DataFimMomento As String = "20-08-" & AnoLectivo

            For Each Aluno In ListaAlunosDecLei357

                Dim identificacaoAluno As XElement = Identificacao(Aluno.Nome_Aluno, _
                        Aluno.Tipo_Identificacao, _
                        Aluno.Numero_Identificacao, _
                        IIf(Aluno.Data_Nascimento = "", Date.Now, Aluno.Data_Nascimento), _
                        Aluno.Nacionalidade_Aluno, _
                        Aluno.Naturalidade_Aluno, _
                        Aluno.Sexo_Aluno)
                ' Contact and parent handling match the other tracks.
                Dim contactoAluno As XElement = Contacto(Aluno.Morada_Aluno, Aluno.Codigo_Postal, _
                Aluno.Cod_DistritoResidencia, Aluno.Cod_ConcelhoResidencia, Aluno.Cod_FreguesiaResidencia, _
                Aluno.Telefone_Aluno, Aluno.Email_Aluno)

                Dim paiAluno As XElement = Nothing
                If Aluno.Tem_Pai Then paiAluno = Pai(Aluno.Naturalidade_Pai, Aluno.Nacionalidade_Pai, Aluno.Formacao_Pai, Aluno.Profissao_Pai, Aluno.Emprego_Pai)

                Dim maeAluno As XElement = Nothing
                If Aluno.Tem_Mae Then maeAluno = Mae(Aluno.Naturalidade_Mae, Aluno.Nacionalidade_Mae, Aluno.Formacao_Mae, Aluno.Profissao_Mae, Aluno.Emprego_Mae)

                Dim ee As XElement = Nothing
                ' Unlike the other three tracks, the full guardian overload is used here for every
                ' code, including 1 and 2.
                ee = EncarregadoEducacao(Aluno.Codigo_EE, Aluno.Naturalidade_EE, Aluno.Nacionalidade_EE, Aluno.Formacao_EE, Aluno.Profissao_EE, Aluno.Emprego_EE)

                ' There is no Nothing check on this result. If it is Nothing, Raiz still emits the
                ' Aluno element, just without an enrolment child.
                Dim matriculaAluno As XElement = Matricula_DecLei357(MomentoExportacao, Aluno.Codigo_Escola, AnoLectivo, _
                Aluno.PK_Matricula, Aluno.PK_Turma, _
                Aluno.CodigoTurma_Misi, DataMaxima, DataFimMomento)

                ' Dec Lei 357 students reuse the EFA extra-information builder.
                Dim outraInfo As XElement = OutraInformacaoEFA(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, _
                Aluno.Tem_Computador, Aluno.Tem_Internet, Aluno.NIF_Aluno, Aluno.SNS_Aluno, _
                Aluno.NumUnicoAluno)

                ListaExportar.Add(Raiz(Aluno.ID_MatriculaMISI, identificacaoAluno, contactoAluno, paiAluno, maeAluno, ee, matriculaAluno, outraInfo))

            Next
        End If

        ' Returns an empty list when all four student lists are Nothing or empty.
        Return ListaExportar
    End Function

    ''' <summary>
    ''' Constrói o XElement com:
    ''' 1º -> Identificacao
    ''' 2º -> Contacto
    ''' 3º -> Pai
    ''' 4º -> Mãe
    ''' 5º -> EncarregadoEducacao
    ''' 6º -> Matricula
    ''' 7º -> Extras
    ''' </summary>
    Function Raiz(IDMatriculaMISI As String, identificacao As XElement, contacto As XElement, pai As XElement, mae As XElement, encarregadoEducacao As XElement, matricula As XElement, extras As XElement) As XElement

        ' Both branches assign the result, so Raiz never returns Nothing.
        Dim RaizReturn As XElement = Nothing

        ' VB string equality treats Nothing as equal to "". A missing ID therefore also produces
        ' an Aluno element without the NumerAl attribute.
        If IDMatriculaMISI = "" Then
            ' Filiacao is always written, even when pai, mae and the guardian are all Nothing. In
            ' that case it comes out as an empty element.
            RaizReturn = <Aluno>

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
            ' The child layout is identical to the branch above; only the NumerAl attribute
            ' differs.
            RaizReturn = <Aluno NumerAl=<%= IDMatriculaMISI %>>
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


        Return RaizReturn


    End Function

    ''' <summary>
    ''' Constrói o XElement com:
    ''' 1º -> Identificacao
    ''' 2º -> Matricula
    ''' 3º -> Extras
    ''' </summary>
    Function Raiz_0M(IDMatriculaMISI As String, identificacao As XElement, matricula As XElement, extras As XElement) As XElement

        ' Builds a reduced Aluno element with no Contacto or Filiacao. The NumerAl rule is the
        ' same as in Raiz.
        Dim RaizReturn As XElement = Nothing

        ' As in Raiz, an empty or Nothing ID leaves out the attribute.
        If IDMatriculaMISI = "" Then
            RaizReturn = <Aluno>

                             <%= identificacao %>
                             <%= matricula %>
                             <%= extras %>
                         </Aluno>
        Else
            RaizReturn = <Aluno NumerAl=<%= IDMatriculaMISI %>>

                             <%= identificacao %>
                             <%= matricula %>
                             <%= extras %>
                         </Aluno>

        End If


        Return RaizReturn


    End Function

    ''' <summary>
    ''' Always returns a Contacto element with Residencia, Telefone and Email in that order.
    ''' Residence codes and the address are written as given.
    ''' </summary>
    Function Contacto(morada As String, codigoPostalLocalidade As String, CodDistritoRes As String, CodConcelhoRes As String, CodFreguesiaRes As String, telefone As String, email As String) As XElement

        ' Every branch below assigns both variables, so neither child is ever omitted from the
        ' result.
        Dim TelefoneXElementReturn As XElement = Nothing
        Dim EmailXElementReturn As XElement = Nothing
        ' A phone is kept, trimmed, only if the trimmed text is numeric and exactly nine
        ' characters long. For example, " 123456789 " becomes 123456789, while "12345" or a blank
        ' value becomes 0. IsNumeric is not a digits-only test, so a nine-character value with a
        ' leading sign such as "-12345678" also passes.
        If Trim(telefone) <> "" Then
            If IsNumeric(Trim(telefone)) = True And Len(Trim(telefone)) = 9 Then
                Dim TelefoneXElement As XElement = <Telefone><%= Trim(telefone) %></Telefone>
                TelefoneXElementReturn = TelefoneXElement
            Else
                Dim TelefoneXElement As XElement = <Telefone>0</Telefone>
                TelefoneXElementReturn = TelefoneXElement
            End If
        Else
            Dim TelefoneXElement As XElement = <Telefone>0</Telefone>
            TelefoneXElementReturn = TelefoneXElement
        End If

        ' Whitespace-only email produces an empty Email element. A non-blank email is written as
        ' given, without trimming.
        If Trim(email) = "" Then
            Dim EmailXElement As XElement = <Email/>
            EmailXElementReturn = EmailXElement
        Else
            Dim EmailXElement As XElement = <Email><%= email %></Email>
            EmailXElementReturn = EmailXElement
        End If

        'Separar o que é CP4 de CP3 de Local do Codigo Postal
        Dim TuplaDeCodigoPostal As Tuple(Of String, String, String) = EncEducacao2122.SplitCP(codigoPostalLocalidade)

        'Construir o XElement
        Dim ContactoXElement As XElement = <Contacto>
                                               <Residencia>
                                                   <Morada><%= morada %></Morada>
                                                   <CodigoPostal>
                                                       <CP4><%= Left(Trim(TuplaDeCodigoPostal.Item1), 4) %></CP4>
                                                       <CP3><%= Left(Trim(TuplaDeCodigoPostal.Item2), 3) %></CP3>
                                                       <CPLocal><%= TuplaDeCodigoPostal.Item3 %></CPLocal>
                                                   </CodigoPostal>
                                                   <Freguesia><%= CodFreguesiaRes %></Freguesia>
                                                   <Concelho><%= CodConcelhoRes %></Concelho>
                                                   <Distrito><%= CodDistritoRes %></Distrito>
                                               </Residencia>
                                               <%= TelefoneXElementReturn %>
                                               <%= EmailXElementReturn %>
                                           </Contacto>

        ' In the returned element, CP4 and CP3 are the trimmed first and second parts from
        ' SplitCP, cut to at most four and three characters. Left returns shorter text whole, so
        ' "12" stays "12". The locality part is written untrimmed.
        Return ContactoXElement

    End Function

#End Region

End Class
