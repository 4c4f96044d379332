' Builds the XML elements for students in an export. DadosAlunos walks up to four student lists
' (profissional, recorrente, EFA and Dec Lei 357). For each student it calls the builders below to
' produce identification, contact, parent and guardian blocks, plus an enrolment block and an
' extra-information block that depend on the group. Raiz then assembles those pieces into one
' Aluno element. The shown builders keep no fields and return detached XElements that the caller
' places. Raiz_0M and Identificacao_0M are reduced variants that drop contact, filiation,
' nationality, birthplace and control digits.
Imports InovarDal
Imports InovarServices


Partial Public Class OldExport

#Region "Novo Modelo MISI"

    ''' <summary>
    ''' Returns one Aluno element per exported student, in group order: all profissional students
    ''' first, then recorrente, EFA and Dec Lei 357, each in its list's own order. A Nothing list
    ''' skips its group, so passing only one list exports only that group. The dictionaries are
    ''' keyed by integer and handed on to the enrolment builders for per-student lookup. The
    ''' profissional branch reads ListaTurmaAgrupadasMISI_Prof directly, so that dictionary must be
    ''' non-null whenever ListaAlunosProfissional is non-null.
    ''' </summary>
    Public Function DadosAlunos(ByVal IDEscola As Integer,
                                ByVal AnoLectivo As Integer,
                                ByVal MomentoExportacao As Integer,
                                ByVal DataInicio As Date,
                                ByVal DataFim As Date,
                                ByVal DataMinimaMomentoExportacao As Date,
                                ByVal DataMaxima As String,
                                ByVal ListaAlunosEFA As List(Of DALDTOs.DTODadosAlunoMISI),
                                ByVal ListaAlunosProfissional As List(Of DALDTOs.DTODadosAlunoMISI),
                                ByVal ListaAlunosRecorrente As List(Of DALDTOs.DTODadosAlunoMISI),
                                ByVal ListaClassificacoesProfissional As Dictionary(Of Integer, List(Of DALDTOs.DTOClassificacoesMISI)),
                                ByVal ListaClassificacoesRecorrente As Dictionary(Of Integer, List(Of DALDTOs.DTOClassificacoesMISI)),
                                ByVal ListaDisciplinasAlunosEFA As Dictionary(Of Int32, List(Of DALDTOs.DTODisciplinaProfessorTurmaMISI)),
                                ByVal ListaFaltasProfissional As Dictionary(Of Integer, List(Of DALDTOs.DTOFaltasMISI)),
                                ByVal ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DALDTOs.DTOFaltasMISI)),
                                ByVal ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)),
                                ByVal ListaTurmaAgrupadasMISI_Prof As Dictionary(Of Integer, List(Of String)),
                                ByVal ListaAlunosDecLei357 As List(Of DALDTOs.DTODadosAlunoMISI),
                                ByVal ListaTurmaAgrupadasMISI_Rec As Dictionary(Of Integer, List(Of String))) As List(Of XElement)


        ' Accumulates results across all four groups; an empty list is returned when every input
        ' list is Nothing or empty.
        Dim listaElementoAlunos As New List(Of XElement)


        ' EscolaAcores is True only when the school's Fk_Dre equals 6. It is passed unchanged to
        ' every Matricula call for the profissional and recorrente groups.
        Dim escola As New DALIDENT.Escola(IDEscola)
        Dim EscolaAcores As Boolean = escola.Fk_Dre = 6


        If ListaAlunosProfissional IsNot Nothing Then
            ' Código dos alunos profissional
            For Each AlunoProfissional In ListaAlunosProfissional
                ' IIf returns Object, so either Date.Now (when the birth date string is empty) or
                ' the string itself is converted to Date when Identificacao is called. The string
                ' is parsed with the current culture, and a value that cannot be parsed raises an
                ' exception that stops the whole export.
                Dim identificacaoProf As XElement = Identificacao(AlunoProfissional.Nome_Aluno,
                                                                  AlunoProfissional.Tipo_Identificacao,
                                                                  AlunoProfissional.Numero_Identificacao,
                                                                  IIf(AlunoProfissional.Data_Nascimento = "", Date.Now,
                                                                      AlunoProfissional.Data_Nascimento),
                                                                  AlunoProfissional.Nacionalidade_Aluno,
                                                                  AlunoProfissional.Naturalidade_Aluno,
                                                                  AlunoProfissional.Sexo_Aluno)


                Dim contactoProf As XElement = Contacto(AlunoProfissional.Morada_Aluno,
                                                        AlunoProfissional.Codigo_Postal,
                                                        AlunoProfissional.Cod_DistritoResidencia,
                                                        AlunoProfissional.Cod_ConcelhoResidencia,
                                                        AlunoProfissional.Cod_FreguesiaResidencia,
                                                        AlunoProfissional.Telefone_Aluno,
                                                        AlunoProfissional.Email_Aluno)


                ' Stays Nothing when the student has no father record. LINQ to XML ignores null
                ' content, so Raiz then emits a Filiacao without a Pai child. The mother block
                ' below works the same way.
                Dim paiProf As XElement = Nothing
                If AlunoProfissional.Tem_Pai Then
                    paiProf = Pai(AlunoProfissional.Naturalidade_Pai,
                                  AlunoProfissional.Nacionalidade_Pai,
                                  AlunoProfissional.Formacao_Pai,
                                  AlunoProfissional.Profissao_Pai,
                                  AlunoProfissional.Emprego_Pai)
                End If

                Dim maeProf As XElement = Nothing
                If AlunoProfissional.Tem_Mae Then
                    maeProf = Mae(AlunoProfissional.Naturalidade_Mae,
                                  AlunoProfissional.Nacionalidade_Mae,
                                  AlunoProfissional.Formacao_Mae,
                                  AlunoProfissional.Profissao_Mae,
                                  AlunoProfissional.Emprego_Mae)
                End If

                Dim eeProf As XElement = Nothing
                ' Codes 1 and 2 use the one-argument EncarregadoEducacao overload with no personal
                ' details. Any other code passes the guardian's own naturalidade, nacionalidade,
                ' formação, profissão and emprego.
                If (AlunoProfissional.Codigo_EE = 1) Or (AlunoProfissional.Codigo_EE = 2) Then
                    eeProf = EncarregadoEducacao(AlunoProfissional.Codigo_EE)
                Else
                    eeProf = EncarregadoEducacao(AlunoProfissional.Codigo_EE,
                                                 AlunoProfissional.Naturalidade_EE,
                                                 AlunoProfissional.Nacionalidade_EE,
                                                 AlunoProfissional.Formacao_EE,
                                                 AlunoProfissional.Profissao_EE,
                                                 AlunoProfissional.Emprego_EE)

                End If


                ' Converter o código misi da turma para identificar as que estao agrupadas para devolver o codigo corrigido

                Dim codigoMisi As String = AlunoProfissional.CodigoTurma_Misi

                ' When the student's class is in the grouped-classes dictionary, the stored class
                ' code is replaced by one rebuilt from the grouped entry. Otherwise
                ' CodigoTurma_Misi is used as is.
                If ListaTurmaAgrupadasMISI_Prof.ContainsKey(AlunoProfissional.PK_Turma) Then

                    ' Each dictionary entry is a list of strings read by index 0, 1 and 2, so it
                    ' must hold at least three items. The first item is implicitly converted to
                    ' Integer, and a non-numeric value throws at this point.
                    Dim IDTurmaAgrupada As Integer = ListaTurmaAgrupadasMISI_Prof(AlunoProfissional.PK_Turma)(0)
                    Dim pkEscola As Integer = ListaTurmaAgrupadasMISI_Prof(AlunoProfissional.PK_Turma)(1)
                    Dim pkTurma As String = ListaTurmaAgrupadasMISI_Prof(AlunoProfissional.PK_Turma)(2)

                    ' Rebuilds the class code from the school year and the grouped class ID. The
                    ' three flags True, False, False match the ones passed to Matricula for this
                    ' group.
                    codigoMisi = ServicoMISI.ConstroiCodigoTurmaParaMISI(AnoLectivo, IDTurmaAgrupada, True, False, False)

                End If

                ' The leading flags (True, False, False) mark this enrolment as profissional.
                ' FK_AnoTurma fills two consecutive parameters. ListaClassificacoesProfissional
                ' and ListaFaltasProfissional go into the classification and absence slots, and
                ' the slots for the other kinds are Nothing. The grouped-class dictionary is
                ' passed again so Matricula can do its own lookups.
                Dim matriculaProf As XElement = Matricula(True, False, False,
                                                          AlunoProfissional.FK_AnoTurma,
                                                          AlunoProfissional.FK_AnoTurma,
                                                          AlunoProfissional.PK_Matricula,
                                                          AlunoProfissional.PK_Turma,
                                                          codigoMisi,
                                                          AlunoProfissional.Codigo_Escola,
                                                          AlunoProfissional.PK_Aluno,
                                                          AnoLectivo,
                                                          MomentoExportacao,
                                                          DataInicio,
                                                          DataFim,
                                                          DataMaxima,
                                                          AlunoProfissional.Trabalhador_Estudante,
                                                          AlunoProfissional.Escalao_ASE,
                                                          AlunoProfissional.Aluno_Deficiente,
                                                          AlunoProfissional.Despacho_502005,
                                                          AlunoProfissional.Cod_CursoME,
                                                          AlunoProfissional.Curriculo_Alternativo,
                                                          ListaClassificacoesProfissional,
                                                          Nothing,
                                                          Nothing,
                                                          ListaFaltasProfissional,
                                                          Nothing,
                                                          AlunoProfissional.Aluno_PIEF,
                                                          ListaTurmaAgrupadasMISI_Prof, EscolaAcores, AlunoProfissional.reduzTurma, AlunoProfissional.aec, AlunoProfissional.cei)


                ' Six-argument extra-information block; the EFA and Dec Lei 357 groups use the
                ' shorter OutraInformacaoEFA instead.
                Dim extrasProf As XElement = OutraInformacao(AlunoProfissional.Subsidio_SSCGA,
                                                             AlunoProfissional.Numero_SSCGA,
                                                             AlunoProfissional.Escalao_EIniciativas,
                                                             AlunoProfissional.Escalao_AbonoFamilia, AlunoProfissional.Tem_Computador, AlunoProfissional.Tem_Internet)


                ' ID_MatriculaMISI decides whether the Aluno element carries the NumerAl
                ' attribute; see Raiz.
                listaElementoAlunos.Add(Raiz(AlunoProfissional.ID_MatriculaMISI, identificacaoProf, contactoProf, paiProf, maeProf, eeProf, matriculaProf, extrasProf))

            Next

        End If

        ' Same construction as the profissional loop, except that the class code is not regrouped
        ' here: CodigoTurma_Misi goes straight to Matricula.
        If ListaAlunosRecorrente IsNot Nothing Then
            ' Código dos alunos recorrente
            For Each AlunoRecorrente In ListaAlunosRecorrente

                Dim identificacaoRec As XElement = Identificacao(AlunoRecorrente.Nome_Aluno,
                                                                 AlunoRecorrente.Tipo_Identificacao,
                                                                 AlunoRecorrente.Numero_Identificacao,
                                                                 IIf(AlunoRecorrente.Data_Nascimento = "", Date.Now,
                                                                     AlunoRecorrente.Data_Nascimento),
                                                                 AlunoRecorrente.Nacionalidade_Aluno,
                                                                 AlunoRecorrente.Naturalidade_Aluno,
                                                                 AlunoRecorrente.Sexo_Aluno)


                Dim contactoRec As XElement = Contacto(AlunoRecorrente.Morada_Aluno,
                                                       AlunoRecorrente.Codigo_Postal,
                                                       AlunoRecorrente.Cod_DistritoResidencia,
                                                       AlunoRecorrente.Cod_ConcelhoResidencia,
                                                       AlunoRecorrente.Cod_FreguesiaResidencia,
                                                       AlunoRecorrente.Telefone_Aluno,
                                                       AlunoRecorrente.Email_Aluno)

                Dim paiRec As XElement = Nothing

                If AlunoRecorrente.Tem_Pai Then
                    paiRec = Pai(AlunoRecorrente.Naturalidade_Pai,
                                 AlunoRecorrente.Nacionalidade_Pai,
                                 AlunoRecorrente.Formacao_Pai,
                                 AlunoRecorrente.Profissao_Pai,
                                 AlunoRecorrente.Emprego_Pai)
                End If


                Dim maeRec As XElement = Nothing

                If AlunoRecorrente.Tem_Mae Then
                    maeRec = Mae(AlunoRecorrente.Naturalidade_Mae,
                                 AlunoRecorrente.Nacionalidade_Mae,
                                 AlunoRecorrente.Formacao_Mae,
                                 AlunoRecorrente.Profissao_Mae,
                                 AlunoRecorrente.Emprego_Mae)
                End If


                Dim eeRec As XElement = Nothing

                If (AlunoRecorrente.Codigo_EE = 1) Or (AlunoRecorrente.Codigo_EE = 2) Then
                    eeRec = EncarregadoEducacao(AlunoRecorrente.Codigo_EE)
                Else
                    eeRec = EncarregadoEducacao(AlunoRecorrente.Codigo_EE,
                                                AlunoRecorrente.Naturalidade_EE,
                                                AlunoRecorrente.Nacionalidade_EE,
                                                AlunoRecorrente.Formacao_EE,
                                                AlunoRecorrente.Profissao_EE,
                                                AlunoRecorrente.Emprego_EE)
                End If


                ' Flags (False, True, False) mark this enrolment as recorrente.
                ' ListaFaltasRecorrente sits one slot later than the profissional absence list, so
                ' the two groups fill different absence parameters. ListaTurmaAgrupadasMISI_Rec is
                ' forwarded to Matricula rather than used here.
                Dim matriculaRec As XElement = Matricula(False, True, False,
                                                         AlunoRecorrente.FK_AnoTurma,
                                                         AlunoRecorrente.FK_AnoTurma,
                                                         AlunoRecorrente.PK_Matricula,
                                                         AlunoRecorrente.PK_Turma,
                                                         AlunoRecorrente.CodigoTurma_Misi,
                                                         AlunoRecorrente.Codigo_Escola,
                                                         AlunoRecorrente.PK_Aluno,
                                                         AnoLectivo,
                                                         MomentoExportacao,
                                                         DataInicio,
                                                         DataFim,
                                                         DataMaxima,
                                                         AlunoRecorrente.Trabalhador_Estudante,
                                                         AlunoRecorrente.Escalao_ASE,
                                                         AlunoRecorrente.Aluno_Deficiente,
                                                         AlunoRecorrente.Despacho_502005,
                                                         AlunoRecorrente.Cod_CursoME,
                                                         AlunoRecorrente.Curriculo_Alternativo,
                                                         ListaClassificacoesRecorrente,
                                                         Nothing,
                                                         Nothing,
                                                         Nothing,
                                                         ListaFaltasRecorrente, AlunoRecorrente.Aluno_PIEF, ListaTurmaAgrupadasMISI_Rec, EscolaAcores,
                                                         AlunoRecorrente.reduzTurma, AlunoRecorrente.aec,
                                                         AlunoRecorrente.cei)


                Dim extrasRec As XElement = OutraInformacao(AlunoRecorrente.Subsidio_SSCGA,
                                                            AlunoRecorrente.Numero_SSCGA,
                                                            AlunoRecorrente.Escalao_EIniciativas,
                                                            AlunoRecorrente.Escalao_AbonoFamilia, AlunoRecorrente.Tem_Computador, AlunoRecorrente.Tem_Internet)


                listaElementoAlunos.Add(Raiz(AlunoRecorrente.ID_MatriculaMISI, identificacaoRec, contactoRec, paiRec, maeRec, eeRec, matriculaRec, extrasRec))

            Next

        End If

        ' The reference date string is built once per group from the fixed "20-08-" prefix and
        ' AnoLectivo in day-month-year text form. It is shared by every EFA student as the cut-off
        ' argument for Matricula_EFA.
        If ListaAlunosEFA IsNot Nothing Then

            ' Código dos alunos EFA
            Dim DataPosterioEF_Sec As String = "20-08-" & CStr(AnoLectivo)

            For Each Aluno As DALDTOs.DTODadosAlunoMISI In ListaAlunosEFA

                Dim identificacaoEFA As XElement = Identificacao(Aluno.Nome_Aluno,
                                                              Aluno.Tipo_Identificacao,
                                                              Aluno.Numero_Identificacao,
                                                              IIf(Aluno.Data_Nascimento = "", Date.Now,
                                                                  Aluno.Data_Nascimento),
                                                              Aluno.Nacionalidade_Aluno,
                                                              Aluno.Naturalidade_Aluno,
                                                              Aluno.Sexo_Aluno)

                Dim contactoEFA As XElement = Contacto(Aluno.Morada_Aluno,
                                                    Aluno.Codigo_Postal,
                                                    Aluno.Cod_DistritoResidencia,
                                                    Aluno.Cod_ConcelhoResidencia,
                                                    Aluno.Cod_FreguesiaResidencia,
                                                    Aluno.Telefone_Aluno,
                                                    Aluno.Email_Aluno)
                Dim paiEFA As XElement = Nothing

                If Aluno.Tem_Pai Then
                    paiEFA = Pai(Aluno.Naturalidade_Pai,
                              Aluno.Nacionalidade_Pai,
                              Aluno.Formacao_Pai,
                              Aluno.Profissao_Pai,
                              Aluno.Emprego_Pai)
                End If

                Dim maeEFA As XElement = Nothing
                If Aluno.Tem_Mae Then
                    maeEFA = Mae(Aluno.Naturalidade_Mae,
                              Aluno.Nacionalidade_Mae,
                              Aluno.Formacao_Mae,
                              Aluno.Profissao_Mae,
                              Aluno.Emprego_Mae)
                End If

                Dim ee As XElement = Nothing
                If (Aluno.Codigo_EE = 1) Or (Aluno.Codigo_EE = 2) Then
                    ee = EncarregadoEducacao(Aluno.Codigo_EE)
                Else
                    ee = EncarregadoEducacao(Aluno.Codigo_EE,
                                             Aluno.Naturalidade_EE,
                                             Aluno.Nacionalidade_EE,
                                             Aluno.Formacao_EE,
                                             Aluno.Profissao_EE,
                                             Aluno.Emprego_EE)
                End If

                ' Uses its own enrolment builder, with the disciplines dictionary and both the
                ' export moment's minimum date and the maximum date. It may return Nothing, which
                ' the check below handles.
                Dim matriculaEFA As XElement = Matricula_EFA(MomentoExportacao,
                                                          AnoLectivo,
                                                          Aluno.PK_Matricula,
                                                          Aluno.PK_Turma,
                                                          Aluno.CodigoTurma_Misi,
                                                          Aluno.Codigo_Escola,
                                                          Aluno.PK_Aluno,
                                                          DataMaxima,
                                                          DataPosterioEF_Sec,
                                                          DataMinimaMomentoExportacao,
                                                          Aluno.Aluno_Deficiente,
                                                         ListaDisciplinasAlunosEFA)

                ' A student whose EFA enrolment element is Nothing is left out entirely: no Aluno
                ' element is produced, even though the identification and family blocks were
                ' already built.
                If matriculaEFA IsNot Nothing Then
                    Dim extras As XElement = OutraInformacaoEFA(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, Aluno.Tem_Computador, Aluno.Tem_Internet)

                    listaElementoAlunos.Add(Raiz(Aluno.ID_MatriculaMISI, identificacaoEFA, contactoEFA, paiEFA, maeEFA, ee, matriculaEFA, extras))
                End If

            Next

        End If

        ' Builds its own copy of the same "20-08-" plus AnoLectivo reference string for
        ' Matricula_DecLei357.
        If ListaAlunosDecLei357 IsNot Nothing Then
            ' Codigo Dec Lei 357
            Dim DataPosterioEF_Sec As String = "20-08-" & CStr(AnoLectivo)

            For Each Aluno As DALDTOs.DTODadosAlunoMISI In ListaAlunosDecLei357

                Dim identificacaoDecLei As XElement = Identificacao(Aluno.Nome_Aluno,
                                                              Aluno.Tipo_Identificacao,
                                                              Aluno.Numero_Identificacao,
                                                              IIf(Aluno.Data_Nascimento = "", Date.Now,
                                                                  Aluno.Data_Nascimento),
                                                              Aluno.Nacionalidade_Aluno,
                                                              Aluno.Naturalidade_Aluno,
                                                              Aluno.Sexo_Aluno)

                Dim contactoDecLei As XElement = Contacto(Aluno.Morada_Aluno,
                                                    Aluno.Codigo_Postal,
                                                    Aluno.Cod_DistritoResidencia,
                                                    Aluno.Cod_ConcelhoResidencia,
                                                    Aluno.Cod_FreguesiaResidencia,
                                                    Aluno.Telefone_Aluno,
                                                    Aluno.Email_Aluno)
                Dim paiDecLei As XElement = Nothing

                If Aluno.Tem_Pai Then
                    paiDecLei = Pai(Aluno.Naturalidade_Pai,
                              Aluno.Nacionalidade_Pai,
                              Aluno.Formacao_Pai,
                              Aluno.Profissao_Pai,
                              Aluno.Emprego_Pai)
                End If

                Dim maeDecLei As XElement = Nothing
                If Aluno.Tem_Mae Then
                    maeDecLei = Mae(Aluno.Naturalidade_Mae,
                              Aluno.Nacionalidade_Mae,
                              Aluno.Formacao_Mae,
                              Aluno.Profissao_Mae,
                              Aluno.Emprego_Mae)
                End If

                Dim ee As XElement = Nothing

                ' Unlike the other three groups, there is no branch on Codigo_EE here. The full
                ' guardian overload is always called, whatever the code is.
                ee = EncarregadoEducacao(Aluno.Codigo_EE,
                                         Aluno.Naturalidade_EE,
                                         Aluno.Nacionalidade_EE,
                                         Aluno.Formacao_EE,
                                         Aluno.Profissao_EE,
                                         Aluno.Emprego_EE)

                ' Takes only the school code, year, enrolment, class, stored class code and the
                ' two date strings. No classification, absence or grouped-class data is passed.
                Dim matriculaDecLei As XElement = Matricula_DecLei357(MomentoExportacao,
                                                                Aluno.Codigo_Escola,
                                                                AnoLectivo,
                                                                Aluno.PK_Matricula,
                                                                Aluno.PK_Turma,
                                                                Aluno.CodigoTurma_Misi,
                                                                DataMaxima, DataPosterioEF_Sec)

                Dim extras As XElement = OutraInformacaoEFA(Aluno.Subsidio_SSCGA, Aluno.Numero_SSCGA, Aluno.Tem_Computador, Aluno.Tem_Internet)

                ' Added without a null check on the enrolment element. If Matricula_DecLei357
                ' returns Nothing, LINQ to XML ignores that content and the Aluno has no Matricula
                ' child.
                listaElementoAlunos.Add(Raiz(Aluno.ID_MatriculaMISI, identificacaoDecLei, contactoDecLei, paiDecLei, maeDecLei, ee, matriculaDecLei, extras))

            Next

        End If


        ' Returns the flat list; wrapping it in a parent document is left to the caller.
        Return listaElementoAlunos


    End Function

#End Region

    ''' <summary>
    ''' Assembles one Aluno element with children in a fixed order: Identificacao, Contacto,
    ''' Filiacao (Pai, Mae, then the guardian), Matricula and the extras. Any argument that is
    ''' Nothing is silently skipped by XElement.Add. For example, a student without a father gets a
    ''' Filiacao holding only Mae and the guardian.
    ''' </summary>
    Public Function Raiz(ByVal IDMatriculaMISI As String,
                             ByVal identificacao As XElement,
                             ByVal contacto As XElement,
                             ByVal pai As XElement,
                             ByVal mae As XElement,
                             ByVal encarregadoEducacao As XElement,
                             ByVal matricula As XElement,
                             ByVal extras As XElement) As XElement

        Dim eleAluno As XElement = Nothing
        ' In Visual Basic, a Nothing string compares equal to "", so both empty and missing IDs
        ' produce an Aluno without the NumerAl attribute.
        If IDMatriculaMISI = "" Then
            eleAluno = New XElement("Aluno")
            eleAluno.Add(identificacao)
            eleAluno.Add(contacto)
            ' The Filiacao element is created even when all three family arguments are Nothing,
            ' giving an empty Filiacao.
            Dim filiacao As XElement = New XElement("Filiacao")
            filiacao.Add(pai)
            filiacao.Add(mae)
            filiacao.Add(encarregadoEducacao)
            eleAluno.Add(filiacao)

            eleAluno.Add(matricula)

            eleAluno.Add(extras)
        Else
            ' A non-empty ID is written verbatim as the NumerAl attribute. The rest of the content
            ' is identical to the branch above.
            eleAluno = New XElement("Aluno", New XAttribute("NumerAl", IDMatriculaMISI))
            eleAluno.Add(identificacao)
            eleAluno.Add(contacto)
            Dim filiacao As XElement = New XElement("Filiacao")
            filiacao.Add(pai)
            filiacao.Add(mae)
            filiacao.Add(encarregadoEducacao)
            eleAluno.Add(filiacao)

            eleAluno.Add(matricula)

            eleAluno.Add(extras)
        End If
        Return eleAluno
    End Function
    ''' <summary>
    ''' Reduced assembly with only Identificacao, Matricula and the extras, in that order. It has
    ''' the same rule as Raiz for the NumerAl attribute when the ID is empty or Nothing.
    ''' </summary>
    Public Function Raiz_0M(ByVal IDMatriculaMISI As String,
                             ByVal identificacao As XElement,
                             ByVal matricula As XElement,
                             ByVal extras As XElement) As XElement
        Dim eleAluno As XElement = Nothing
        If IDMatriculaMISI = "" Then
            eleAluno = New XElement("Aluno")
            eleAluno.Add(identificacao)

            eleAluno.Add(matricula)

            eleAluno.Add(extras)
        Else
            eleAluno = New XElement("Aluno", New XAttribute("NumerAl", IDMatriculaMISI))
            eleAluno.Add(identificacao)

            eleAluno.Add(matricula)

            eleAluno.Add(extras)
        End If
        Return eleAluno
    End Function

    ''' <summary>
    ''' Returns a Contacto element holding a Residencia (Morada, CodigoPostal, Freguesia, Concelho,
    ''' Distrito, in that order) followed by Telefone and Email. The address fields are written
    ''' unchanged. Telefone and Email are always present, even when the inputs are blank.
    ''' </summary>
    Public Function Contacto(ByVal morada As String,
                             ByVal codigoPostalLocalidade As String,
                             ByVal CodDistritoRes As String,
                             ByVal CodConcelhoRes As String,
                             ByVal CodFreguesiaRes As String,
                             ByVal telefone As String, ByVal email As String) As XElement

        Dim eleTelefone As XElement = Nothing
        Dim eleEmail As XElement = Nothing

        ' The phone is kept only when its trimmed form is numeric and exactly nine characters
        ' long. For example, " 123456789 " becomes "123456789", while "12345" or a blank value
        ' becomes "0".
        If Trim(telefone) <> "" Then
            If IsNumeric(Trim(telefone)) And Len(Trim(telefone)) = 9 Then
                eleTelefone = New XElement("Telefone")
                eleTelefone.Add(Trim(telefone))
            Else
                eleTelefone = New XElement("Telefone")
                eleTelefone.Add("0")
            End If
        Else
            eleTelefone = New XElement("Telefone")
            eleTelefone.Add("0")
        End If

        ' A blank or whitespace-only email produces an empty Email element. Otherwise the
        ' original, untrimmed value is written.
        If Trim(email) = "" Then
            eleEmail = New XElement("Email")
        Else
            eleEmail = New XElement("Email")
            eleEmail.Add(email)
        End If

        ' Address parts are added without trimming or validation. A Nothing value leaves the
        ' element empty, because null content is ignored.
        Dim eleMorada = New XElement("Morada")
        eleMorada.Add(morada)


        Dim eleCodPostal = New XElement("CodigoPostal")
        eleCodPostal.Add(codigoPostalLocalidade)


        Dim eleCodFreguesia = New XElement("Freguesia")
        eleCodFreguesia.Add(CodFreguesiaRes)


        Dim eleCodConcelho = New XElement("Concelho")
        eleCodConcelho.Add(CodConcelhoRes)


        Dim eleCodDistrito = New XElement("Distrito")
        eleCodDistrito.Add(CodDistritoRes)


        ' Residencia is placed before Telefone and Email, so the child order of Contacto is fixed
        ' by the Add calls below.
        Dim eleContacto As XElement = New XElement("Contacto")

        Dim eleResidencia = New XElement("Residencia")
        eleResidencia.Add(eleMorada)
        eleResidencia.Add(eleCodPostal)
        eleResidencia.Add(eleCodFreguesia)
        eleResidencia.Add(eleCodConcelho)
        eleResidencia.Add(eleCodDistrito)

        eleContacto.Add(eleResidencia)

        eleContacto.Add(eleTelefone)
        eleContacto.Add(eleEmail)


        Return eleContacto

    End Function
    ''' <summary>
    ''' Builds the Identificacao element: Nome, BI, DataNascimento, Nacionalidade, Naturalidade and
    ''' Sexo. Only the document types "1" and "5" get computed control digits. Every other type
    ''' writes an empty DigitosControlo attribute and the number as given, minus spaces.
    ''' </summary>
    Public Function Identificacao(ByVal nome As String,
                             ByVal tipoIdentificacao As String,
                             ByVal numeroIdentificacao As String,
                             ByVal dataNascimento As Date,
                             ByVal nacionalidade As String,
                             ByVal naturalidade As String,
                             ByVal sexo As String) As XElement

        Dim digitosControl As String = ""
        Dim novoNumeroIdentificacao As String = numeroIdentificacao
        ' Type "1" keeps the given number and asks Service.DaDigitoBI for the control digit, which
        ' is written as text.
        If (tipoIdentificacao = "1") Then
            digitosControl = New Service().DaDigitoBI(numeroIdentificacao).ToString
        ElseIf (tipoIdentificacao = "5") Then
            ' Type "5" takes both values from DaControloCC's list: the first item becomes the
            ' control digits and the last replaces the number. A single-item list makes both come
            ' from the same entry, and an empty list throws.
            Dim listaCC As List(Of String) = New Service().DaControloCC(numeroIdentificacao)
            novoNumeroIdentificacao = listaCC.Last
            digitosControl = listaCC.First
        End If

        Dim eleIdentificacao As XElement = New XElement("Identificacao")

        Dim eleNome = New XElement("Nome")
        eleNome.Add(nome)

        eleIdentificacao.Add(eleNome)

        ' XML literal with embedded expressions: Tipo and DigitosControlo become attributes, and
        ' all spaces are removed from the number in the element text.
        Dim eleBi = <BI Tipo=<%= tipoIdentificacao %> DigitosControlo=<%= digitosControl %>><%= Replace(novoNumeroIdentificacao, " ", "") %></BI>
        eleIdentificacao.Add(eleBi)

        Dim eleDataNascimento = New XElement("DataNascimento")
        ' The date is formatted by UtilXml.FormataData. When DadosAlunos passed Date.Now for a
        ' missing birth date, the current date is what gets written here.
        eleDataNascimento.Add(UtilXml.FormataData(dataNascimento))
        eleIdentificacao.Add(eleDataNascimento)

        Dim eleNacionalidade = New XElement("Nacionalidade")
        eleNacionalidade.Add(nacionalidade)
        eleIdentificacao.Add(eleNacionalidade)

        Dim eleNaturalidade = New XElement("Naturalidade")
        eleNaturalidade.Add(naturalidade)
        eleIdentificacao.Add(eleNaturalidade)

        Dim eleSexo = New XElement("Sexo")
        eleSexo.Add(sexo)
        eleIdentificacao.Add(eleSexo)

        Return eleIdentificacao

    End Function

    ''' <summary>
    ''' Reduced identification with only Nome, a BI carrying just the Tipo attribute (no control
    ''' digits, number as given minus spaces), DataNascimento and Sexo.
    ''' </summary>
    Public Function Identificacao_0M(ByVal nome As String,
                             ByVal tipoIdentificacao As String,
                             ByVal numeroIdentificacao As String,
                             ByVal dataNascimento As Date,
                             ByVal sexo As String) As XElement


        Dim eleIdentificacao As XElement = New XElement("Identificacao")


        Dim eleNome = New XElement("Nome")
        eleNome.Add(nome)

        eleIdentificacao.Add(eleNome)


        ' No DigitosControlo attribute is produced here, so no Service call is made for any
        ' document type.
        Dim eleBi = <BI Tipo=<%= tipoIdentificacao %>><%= Replace(numeroIdentificacao, " ", "") %></BI>
        eleIdentificacao.Add(eleBi)


        Dim eleDataNascimento = New XElement("DataNascimento")
        eleDataNascimento.Add(UtilXml.FormataData(dataNascimento))
        eleIdentificacao.Add(eleDataNascimento)

        Dim eleSexo = New XElement("Sexo")
        eleSexo.Add(sexo)
        eleIdentificacao.Add(eleSexo)


        Return eleIdentificacao

    End Function

    ''' <summary>
    ''' Builds a Pai element with five children in fixed order: Naturalidade, Nacionalidade,
    ''' FormacaoAcademica, Profissao and SituacaoEmprego. Each value is written unchanged, and a
    ''' Nothing value yields an empty child rather than omitting it.
    ''' </summary>
    Public Function Pai(ByVal naturalidade As String,
                        ByVal nacionalidade As String,
                        ByVal formacaoAcademica As String,
                        ByVal profissao As String,
                        ByVal situacaoEmprego As String) As XElement

        Dim elePai = New XElement("Pai")

        Dim eleNaturalidade = New XElement("Naturalidade")
        eleNaturalidade.Add(naturalidade)
        elePai.Add(eleNaturalidade)

        Dim eleNacionalidade = New XElement("Nacionalidade")
        eleNacionalidade.Add(nacionalidade)
        elePai.Add(eleNacionalidade)

        Dim eleFormacaoAcademica = New XElement("FormacaoAcademica")
        eleFormacaoAcademica.Add(formacaoAcademica)
        elePai.Add(eleFormacaoAcademica)

        Dim eleProfissao = New XElement("Profissao")
        eleProfissao.Add(profissao)
        elePai.Add(eleProfissao)

        Dim eleSituacaoEmprego = New XElement("SituacaoEmprego")
        eleSituacaoEmprego.Add(situacaoEmprego)
        elePai.Add(eleSituacaoEmprego)

        Return elePai

    End Function
End Class
