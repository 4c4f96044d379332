Imports System.Data.SqlClient
Imports InovarServices.Funcoes
Imports InovarServices.GLOBAL_.UtilService
Imports InovarServices.GLOBAL_
Imports InovarServices.UtilXml
Imports InovarServices.DALDTOs
Imports InovarServices.UtilConnectionString.UtilConnectionString
Imports InovarMais.Core.Extensions.Enumerables
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Dates
Imports InovarServices.EnsinoBasico
Imports InovarServices.EnsinoBasico.Funcoes
Imports InovarServices.EnsinoSecundario
Imports InovarDal.DALENSINOBASICO
Imports InovarDal.DALGlobal
Imports InovarDal
Imports InovarDal.Turma
Imports InovarDal.Custom.Table
Imports InovarDal.PeriodoLectivo
Imports InovarDal.Matricula

Partial Public Class OldExport1920


    ''' <summary>
    ''' Returns InformacaoEscolar with EnsinoMatricula first and SituacaoActual second, and the
    ''' situation value is the literal "1". ProgramaProfissional is checked before
    ''' ProgramaRecorrente, and both are checked before Secundario, so a student with several flags
    ''' gets the first matching branch.
    ''' </summary>
    Public Function Matricula_0M(ByVal ProgramaProfissional As Boolean, ByVal Secundario As Boolean, ByVal ProgramaRecorrente As Boolean, ByVal IDAno As Integer, ByVal idAnoNaTurmaMatricula As Integer, ByVal IDMatricula As Integer, ByVal IDTurma As Integer, ByVal IDAluno As Integer, ByVal AnoLectivo As Integer, ByVal DataMaxima As String, ByVal CodCursoProfissional_ME As Integer, ByVal alunoPIEF As Boolean) As XElement

        Dim TempString() As String = Nothing
        Dim DataSituacao As String = ""

        If ProgramaProfissional = True Then

            ' Each of the three service replies is split on "#" and only element 1, the date, is
            ' read, so the reply must contain at least one "#" for TempString(1) to exist.
            TempString = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula, DataMaxima), "#")

        ElseIf ProgramaRecorrente = True Then

            TempString = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula, DataMaxima), "#")

        Else

            TempString = Split(ServicoMISI.DaValoresSituacaoMatriculaAluno(IDMatricula, DataMaxima), "#")

        End If

        Dim XmlSituacao As XElement = Nothing

        DataSituacao = TempString(1)

        ' An empty date field falls back to DataMaxima, so DataAnotacao is always filled.
        If DataSituacao = "" Then

            DataSituacao = DataMaxima

        End If

        ' FormataData formats the chosen date string for the attribute, and the element text is
        ' the fixed "1".
        XmlSituacao = New XElement("SituacaoActual", _
                 New XAttribute("DataAnotacao", FormataData(DataSituacao)), "1")

        Dim XmlEnsinoMatricula As XElement = Nothing


        If ProgramaProfissional Then

            XmlEnsinoMatricula = SecundarioProfissional(IDAno, CodCursoProfissional_ME)

        ElseIf ProgramaRecorrente Then

            ' The regime returned for the enrolment goes unchanged into RegimeFrequencia.
            Dim regime As Integer = DaRegimeAlunoRecorrente(IDMatricula)

            ' Subtracting 4 turns the year id into the school year number, e.g. IDAno 14 gives 10
            ' and IDAno 16 gives 12, which matches the 14→10 mapping in RegularSecundario.
            XmlEnsinoMatricula = SecundarioRecorrente(CodCursoProfissional_ME, regime, IDAno - 4)

        Else

            ' The level dictionary is built from the year id and indexed directly with
            ' NivelEnsino.Vocacional, so that key must be present in what VerificaNivelPeloAno
            ' returns.
            Dim niveisEnsinoDicionarioAno As Dictionary(Of NivelEnsino, Boolean) = (New TurmaServiceNovoLayout).VerificaNivelPeloAno(IDAno)
            Dim bAnoVocacional As Boolean = niveisEnsinoDicionarioAno(NivelEnsino.Vocacional)

            ' The checks run in this order: secondary, then CEF year, then vocational, then PIEF,
            ' then integrated arts enrolment, and otherwise plain basic. Only the first match is
            ' used.
            If Secundario Then

                XmlEnsinoMatricula = RegularSecundario(IDAno, IDTurma, IDMatricula, CDateMinha(DataMaxima))

            ElseIf VerificaSeAnoCEF(IDAno) Then

                XmlEnsinoMatricula = RegularCEF(IDTurma, IDAno)

            ElseIf bAnoVocacional Then

                XmlEnsinoMatricula = RegularVocacional(IDTurma, IDAno)

            ElseIf alunoPIEF Then '########## PIEF ############
                '####### CÓDIGO PARA A PARTE DO EB!! ###################
                XmlEnsinoMatricula = RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)

            ElseIf New InovarDal.DALENSINOBASICO.Matricula(IDMatricula).EnsinoArtisticoIntegrado Then
                '####### CÓDIGO PARA ENSINO ARTÍSTICO ESPECALISADO #####
                XmlEnsinoMatricula = RegularEBEnsinoArticuladoIntegrado(IDMatricula)

            Else

                ' Plain basic education is the default: RegularEB maps the year id to a cycle and
                ' a year.
                XmlEnsinoMatricula = RegularEB(IDAno)

            End If

        End If

        ' XElement skips Nothing content, so if a builder returned Nothing, only SituacaoActual
        ' would remain inside InformacaoEscolar.
        Dim XmlInformacaoEscolar As New XElement("InformacaoEscolar", _
          XmlEnsinoMatricula, _
          XmlSituacao)

        Return XmlInformacaoEscolar

    End Function

    ''' <summary>
    ''' This is the EFA counterpart of Matricula_0M. The situation date comes from the EFA service,
    ''' which also receives DataLimiteMomentoZero, and the course element always comes from
    ''' RegularEFA.
    ''' </summary>
    Public Function Matricula_0M_EFA(ByVal IDMatricula As Integer, ByVal IDTurma As Integer, ByVal IDAluno As Integer, ByVal DataMaxima As String, ByVal DataLimiteMomentoZero As String, ByVal CodCursoMISI As Integer) As XElement

        Dim DataSituacao As String = ""

        ' The reply follows the same '#'-separated format, and index 1 must exist.
        Dim TempString() As String = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoEFA(IDMatricula, DataMaxima, DataLimiteMomentoZero), "#")

        Dim XmlSituacao As XElement = Nothing

        DataSituacao = TempString(1)

        If DataSituacao = "" Then

            ' Unlike Matricula_0M, an empty date falls back to DataLimiteMomentoZero rather than
            ' DataMaxima.
            DataSituacao = DataLimiteMomentoZero

        End If

        XmlSituacao = New XElement("SituacaoActual", _
                 New XAttribute("DataAnotacao", FormataData(DataSituacao)), "1")

        Dim XmlEnsinoMatricula As XElement = RegularEFA(IDTurma)

        Dim XmlInformacaoEscolar As New XElement("InformacaoEscolar", _
          XmlEnsinoMatricula, _
          XmlSituacao)

        Return XmlInformacaoEscolar

    End Function


    ''' <summary>
    ''' This is the DL357 variant. The date comes from the stored enrolment date, not from a service
    ''' string, and the course element is built from the modality alone.
    ''' </summary>
    Public Function Matricula_0M_DecLei357(ByVal IDMatricula As Integer, ByVal Modalidade As Integer, ByVal DataLimiteMomentoZero As String) As XElement

        Dim DataSituacao As String = ""

        Dim _matDL357 As New MatriculaDecLei357(IDMatricula)

        ' When the record has an enrolment date, it is turned into a zero-padded day-month-year
        ' string before FormataData formats it.
        If _matDL357.DataMatriculaHasValue Then

            DataSituacao = _matDL357.DataMatricula.To_ddmmyyyy_ZeroPadded

        End If


        Dim XmlSituacao As XElement = Nothing

        If DataSituacao = "" Then

            DataSituacao = DataLimiteMomentoZero

        End If

        XmlSituacao = New XElement("SituacaoActual", _
                 New XAttribute("DataAnotacao", FormataData(DataSituacao)), "1")

        ' Modalidade is passed straight into the DL357 element without any mapping.
        Dim XmlEnsinoMatricula As XElement = RegularDecLei357(Modalidade)

        Dim XmlInformacaoEscolar As New XElement("InformacaoEscolar", _
          XmlEnsinoMatricula, _
          XmlSituacao)

        Return XmlInformacaoEscolar


    End Function

    ''' <summary>
    ''' Obtem os dados EFA
    ''' </summary>
    ''' <param name="MomentoExportacao"></param>
    ''' <param name="CodigoEscola"></param>
    ''' <param name="AnoLectivo"></param>
    ''' <param name="IDMatricula"></param>
    ''' <param name="CodigoTurmaMisi"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Matricula_EFA(ByVal MomentoExportacao As Integer, ByVal AnoLectivo As Integer, ByVal IDMatricula As Integer,
                                         ByVal IDTurma As Integer, ByVal CodigoTurmaMisi As String, ByVal CodigoEscola As String, ByVal IDAluno As Integer, ByVal DataMaxima As String, ByVal DataLimiteMomentoZero As String, ByVal DataMinimaMomentoExportacao As Date, ByVal NEE As Boolean, ByVal ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI)), ByVal ASE As Integer) As XElement
        ' Passes every argument, in the same order, to OldExport2425.Matricula_EFA and returns its
        ' result, adding no logic of its own.
        Return New OldExport2425().Matricula_EFA(MomentoExportacao, AnoLectivo, IDMatricula, IDTurma, CodigoTurmaMisi, CodigoEscola, IDAluno, DataMaxima, DataLimiteMomentoZero, DataMinimaMomentoExportacao, NEE, ListaDisciplinasAlunosEFA, ASE)
    End Function

    ''' <summary>
    ''' Obtem os dados DecLei
    ''' </summary>
    ''' <param name="MomentoExportacao"></param>
    ''' <param name="CodigoEscola"></param>
    ''' <param name="AnoLectivo"></param>
    ''' <param name="IDMatricula"></param>
    ''' <param name="CodigoTurmaMisi"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Matricula_DecLei357(ByVal MomentoExportacao As Integer, ByVal CodigoEscola As String, ByVal AnoLectivo As Integer, ByVal IDMatricula As Integer,
                                         ByVal IDModalidade As Integer, ByVal CodigoTurmaMisi As String, ByVal DataMaxima As String, ByVal DataLimiteMomentoZero As String) As XElement

        ' The enrolment count is a constant 1 and is written as it stands into NumeroMatriculas.
        Dim NumeroMatriculas As Integer = 1

        ' 6 e 12 - Desistência
        ' 7 e 13 - Termo da medida
        ' 8 e 14 - Transferência para outra escola
        ' 9 e 15 - Abandono
        ' 10 e 16 - Falecimento

        Dim DataSituacao As String = ""
        '###############################################################
        '        EB
        '###############################################################


        Select Case MomentoExportacao
            ' At moment 4 DataMaxima is replaced by 31 July of the following year, e.g. AnoLectivo
            ' 2019 gives "31-07-2020". CStr turns it back into text in the current culture's
            ' format, and CDate later parses it again. Moments 2 and 3 keep the value passed in.
            Case 4
                DataMaxima = CStr(CDateMinha("31-07-" & AnoLectivo + 1))
            Case 2
            Case 3

        End Select

        '###############################################################
        '        SITUAÇÃO ACTUAL
        '###############################################################

        Dim XmlSituacao As XElement = Nothing
        Dim XmlSiutacao2 As XElement = Nothing


        '0 - Matriculado;
        Dim Situacao As Integer = 1
        ' Loads the DL357 enrolment record once. It supplies both the start date and the
        ' completion data.
        Dim _matDL357 As New MatriculaDecLei357(IDMatricula)

        ' The enrolment date is used as the first choice for the situation date.
        If _matDL357.DataMatriculaHasValue Then

            DataSituacao = _matDL357.DataMatricula.To_ddmmyyyy_ZeroPadded

        End If

        ' If there is no enrolment date, DataLimiteMomentoZero is used instead, as in
        ' Matricula_0M_DecLei357.
        If DataSituacao = "" Then

            DataSituacao = DataLimiteMomentoZero

        End If

        '1 - Concluido;  
        If _matDL357.DataFinalCursoHasValue Then

            ' A recorded end date takes priority over the enrolment date and also changes the
            ' situation code.
            DataSituacao = _matDL357.DataFinalCurso.To_ddmmyyyy_ZeroPadded

            ' The situation becomes 4 only when Aprovado has a value and is True. It becomes 5
            ' when Aprovado is False or missing, and it stays 1 when there is no end date.
            Situacao = If(_matDL357.AprovadoHasValue, If(_matDL357.Aprovado, 4, 5), 5)

        End If


        ' Unlike the Matricula_0M family, the situation value here is variable: 1, 4 or 5.
        XmlSituacao = New XElement("SituacaoActual", _
           New XAttribute("DataAnotacao", FormataData(DataSituacao)), Situacao)


        '###############################################################
        '        ENSINO
        '###############################################################
        ' At moments 2 to 4 the class is listed with the subjects and grades of period P1 to P3.
        Dim XmlTurmas As List(Of XElement) = If(MomentoExportacao >= 2, InscricaoTurmaDecLei357(IDMatricula, CDate(DataMaxima), "P" & (MomentoExportacao - 1), CodigoTurmaMisi), Nothing)
        Dim XmlEnsinoMatricula As XElement = Nothing


        ' The course element depends only on IDModalidade, which is passed through
        ' RegularDecLei357.
        XmlEnsinoMatricula = RegularDecLei357(IDModalidade)


        ' The element layout is fixed: school, course, count, situation, then constant flags
        ' (working student False, SASE "0", special needs False with ReduzTurma "2", alternative
        ' curriculum False, AEC "false"), then class inscriptions. Nothing children are skipped,
        ' so before moment 2 InscricaoTurmas is empty.
        Dim XmlInformacaoEscolar = New XElement("InformacaoEscolar", _
            New XElement("Escola", CodigoEscola), _
                XmlEnsinoMatricula, _
                New XElement("NumeroMatriculas", NumeroMatriculas), _
        XmlSituacao, XmlSiutacao2, _
        New XElement("TrabEstudante", _
                     ConvertBooleanParaTexto(False)), _
                     New XElement("BeneficiarioSASE", "0"), _
                        New XElement("NecessidadesEspeciais", _
                            New XAttribute("ReduzTurma", "2"), _
                            ConvertBooleanParaTexto(False)), _
         New XElement("CurriculoAlternativo", ConvertBooleanParaTexto(False)), _
         New XElement("AEC", "false"), _
         New XElement("InscricaoTurmas", XmlTurmas))

        Return XmlInformacaoEscolar


    End Function

    ''' <summary>
    ''' Envia a linha correspondente ao RegularPre
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RegularPre() As XElement

        ' Pre-school needs no details, so it is just an empty PreEscolar element inside
        ' EnsinoMatricula.
        Return New XElement("EnsinoMatricula", _
                            New XElement("PreEscolar"))

    End Function

    ''' <summary>
    ''' Envia a linha correspondente ao RegularEB
    ''' </summary>
    ''' <param name="IDAno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RegularEB(ByVal IDAno As Integer) As XElement

        ' Cycle and year stay 0 for any year id outside 5 to 13, and those zeros are written out.
        Dim Ciclo As Integer = 0
        Dim Ano As Integer = 0

        ' Ids 5–8 map to cycle 1, years 1–4; ids 9–10 map to cycle 2, years 5–6; ids 11–13 map to
        ' cycle 3, years 7–9. For example, IDAno 12 gives CicloEB 3 and AnoEB 8.
        Select Case IDAno
            Case 5
                Ciclo = 1 : Ano = 1
            Case 6
                Ciclo = 1 : Ano = 2
            Case 7
                Ciclo = 1 : Ano = 3
            Case 8
                Ciclo = 1 : Ano = 4
            Case 9
                Ciclo = 2 : Ano = 5
            Case 10
                Ciclo = 2 : Ano = 6
            Case 11
                Ciclo = 3 : Ano = 7
            Case 12
                Ciclo = 3 : Ano = 8
            Case 13
                Ciclo = 3 : Ano = 9
        End Select

        Return New XElement("EnsinoMatricula", _
                    New XElement("Basico", _
                        New XElement("RegularEB", _
                            New XElement("CicloEB", Ciclo), _
                            New XElement("AnoEB", Ano))))

    End Function

    ''' <summary>
    ''' Envia a linha correspondente ao RegularSecundario
    ''' </summary>
    ''' <param name="IDAno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RegularSecundario(ByVal IDAno As Integer, ByVal IDTurmaInicial As Integer, ByVal IDMatricula As Integer, ByVal DataMomento As Date) As XElement
        ' Only ids 14, 15 and 16 map to years 10, 11 and 12; any other id leaves 0.
        Dim AnoSecundario As Integer = 0
        Dim regularTecOuArtistico As XElement = Nothing

        Dim svcMISISec As New MISIService
        Dim DadosCurso As DTOCursosMisi = Nothing

        Select Case IDAno
            Case 14
                AnoSecundario = 10
            Case 15
                AnoSecundario = 11
            Case 16
                AnoSecundario = 12
        End Select

        ' The course type and the MISI course code are both looked up from the class, not from the
        ' enrolment.
        DadosCurso = svcMISISec.DaTipoDoCursoECodigoMisiPelaTurma(IDTurmaInicial)

        ' Only the types "CH", "T" and "A" produce a child. Any other type leaves
        ' regularTecOuArtistico as Nothing, which yields an empty Secundario. Artistico alone adds
        ' a fixed Modalidade "1" before Ano.
        Select Case DadosCurso.TipoCurso

            Case "CH"
                regularTecOuArtistico = New XElement("RegularCH", _
                                                         New XElement("Ano", AnoSecundario), _
                                                         New XElement("Curso", DadosCurso.codigoCursoMISI))

            Case "T"

                regularTecOuArtistico = New XElement("RegularTecnologico", _
                                         New XElement("Ano", AnoSecundario), _
                                         New XElement("Curso", DadosCurso.codigoCursoMISI))

            Case "A"

                regularTecOuArtistico = New XElement("Artistico", _
                                                    New XElement("Modalidade", "1"), _
                                                         New XElement("Ano", AnoSecundario), _
                                                         New XElement("Curso", DadosCurso.codigoCursoMISI))

        End Select

        Return New XElement("EnsinoMatricula", _
                            New XElement("Secundario", _
                                regularTecOuArtistico))

    End Function
    Public Function RegularCEF(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement
        ' ver tabela T_Plano_Curso_Tipo_Estrutura para obter o TIPO e o CURSO
        Dim Tipo_Curso As Integer = 0
        Dim Curso As Integer = 0
        Dim XmlEnsinoMatricula As XElement = Nothing
        ' The service list holds the type at index 0 and the course at index 1, so it needs at
        ' least two entries.
        Dim lista As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_CEF(IDTurma)
        Tipo_Curso = lista(0)
        Curso = lista(1)
        Select Case IDAno

            ' Year ids 42 to 45 are written under Secundario/CEF. Every other id gets the same
            ' Tipo and Curso under Basico/CEFEB.
            Case 42, 43, 44, 45
                XmlEnsinoMatricula = New XElement("EnsinoMatricula", _
                              New XElement("Secundario", _
                                New XElement("CEF", _
                                    New XElement("Tipo", Tipo_Curso), _
                                    New XElement("Curso", Curso))))
            Case Else
                XmlEnsinoMatricula = New XElement("EnsinoMatricula", _
                                          New XElement("Basico", _
                                           New XElement("CEFEB", _
                                           New XElement("Tipo", Tipo_Curso), _
                                           New XElement("Curso", Curso))))
        End Select

        Return XmlEnsinoMatricula

    End Function

    Public Function SecVocacional(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement
        ' ver tabela T_Plano_Curso_Tipo_Estrutura para obter o TIPO e o CURSO
        Dim Tipo_Curso As Integer = 0
        Dim Curso As Integer = 0
        Dim XmlEnsinoMatricula As XElement = Nothing
        ' Uses the same vocational lookup as RegularVocacional, but the result is always written
        ' as secondary CEF.
        Dim lista As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_Vocacional(IDTurma)
        Tipo_Curso = lista(0)
        Curso = lista(1)

        XmlEnsinoMatricula = New XElement("EnsinoMatricula", _
                                            New XElement("Secundario", _
                                                New XElement("CEF", _
                                                    New XElement("Tipo", Tipo_Curso), _
                                                    New XElement("Curso", Curso))))
        Return XmlEnsinoMatricula
    End Function

    Public Function RegularVocacional(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement
        ' ver tabela T_Plano_Curso_Tipo_Estrutura para obter o TIPO e o CURSO
        Dim Tipo_Curso As Integer = 0
        Dim Curso As Integer = 0
        ' Only the type is read at first, because it decides which branch builds the element.
        Dim lista As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_Vocacional(IDTurma)
        Tipo_Curso = lista(0)

        ' Types 5, 6 and 8 go to SecVocacional, which repeats the service lookup and writes
        ' secondary CEF. All other types stay in basic CEFEB.
        If Tipo_Curso.IsIn(5, 6, 8) Then

            Return SecVocacional(IDTurma, IDAno)

        End If
        ' The course is read only on the basic path, so the list needs index 1 here as well.
        Curso = lista(1)

        Return New XElement("EnsinoMatricula", _
                            New XElement("Basico", _
                                New XElement("CEFEB", _
                                New XElement("Tipo", Tipo_Curso), _
                                New XElement("Curso", Curso))))

    End Function

    Public Function RegularPIEFEB(ByVal IDTurma As Integer, ByVal idAnoNaTurmaMatricula As Integer) As XElement

        Dim serviceTurma As New TurmaServiceNovoLayout

        Dim niveisEnsinoDicionarioAno As Dictionary(Of NivelEnsino, Boolean)

        ' The enrolment's own year id is preferred. A value of 0 makes the level come from the
        ' class year instead.
        If Not idAnoNaTurmaMatricula = 0 Then
            niveisEnsinoDicionarioAno = serviceTurma.VerificaNivelPeloAno(idAnoNaTurmaMatricula)
        Else
            niveisEnsinoDicionarioAno = serviceTurma.VerificaAnoTurmaPelaTurma(IDTurma)
        End If

        Dim cicloPIEFEB As Integer = 0

        ' The first true level wins: first cycle, then second, then third. If none is set, CicloEB
        ' is written as 0.
        If niveisEnsinoDicionarioAno(NivelEnsino.BasicoPrimeiro) Then
            cicloPIEFEB = 1

        ElseIf niveisEnsinoDicionarioAno(NivelEnsino.BasicoSegundo) Then
            cicloPIEFEB = 2

        ElseIf niveisEnsinoDicionarioAno(NivelEnsino.BasicoTerceiro) Then
            cicloPIEFEB = 3

        End If

        Return New XElement("EnsinoMatricula",
                            New XElement("Basico",
                               New XElement("PIEFEB",
                               New XElement("CicloEB", cicloPIEFEB))))
    End Function

    ''' <summary>
    ''' Envia a linha correspondente ao Secundário do tipo Profissional
    ''' Ou 
    ''' Ensino Especial Recorrente!!!! os codigos do cursos sao os mesmos 
    ''' </summary>
    ''' <param name="IDAno"></param>
    ''' <param name="CodCurso"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SecundarioProfissional(ByVal IDAno As Integer, ByVal CodCurso As Integer) As XElement

        Dim Ano As Integer = 0

        ' Year ids 14, 15 and 16 become professional years 1, 2 and 3, and any other id gives 0.
        Select Case IDAno
            Case 14
                Ano = 1
            Case 15
                Ano = 2
            Case 16
                Ano = 3
        End Select

        ' Left keeps at most the first six characters of the code, e.g. 12345678 gives "123456",
        ' while shorter codes are written unchanged.
        Return New XElement("EnsinoMatricula", _
                                New XElement("Secundario", _
                                    New XElement("Profissional", _
                                        New XElement("Ano", Ano), _
                                    New XElement("Curso", Left(CStr(CodCurso), 6)))))

    End Function


    ''' <summary>
    ''' The year is written exactly as the caller computed it, since Matricula_0M already subtracts
    ''' 4 from the year id.
    ''' </summary>
    Public Function SecundarioRecorrente(ByVal CodCurso As Integer, ByVal regime As Integer, ByVal ano As Integer) As XElement


        Return New XElement("EnsinoMatricula", _
                                New XElement("Secundario", _
                                             New XElement("Recorrente",
                                                                                 New XElement("Ano", ano),
                                                                                 New XElement("Rec_Curso", CodCurso),
                                                                                 New XElement("RegimeFrequencia", regime)
                                                                                 )
                                             )
                                )


    End Function

    ''' <summary>
    ''' Envia a linha correspondente ao RegularEFA
    ''' </summary>
    ''' <param name="IDTurma"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RegularEFA(ByVal IDTurma As Integer) As XElement

        Dim Tipo_Curso As Integer = 0
        Dim Curso As Integer = 0
        Dim XmlEnsinoMatricula As XElement = Nothing
        ' The EFA lookup returns the type at index 0 and the course at index 1.
        Dim lista As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_EFA(IDTurma)
        Tipo_Curso = lista(0)
        Curso = lista(1)

        ' Type 99 is written as secondary EFA with TipoEFA fixed at "1". Every other type keeps
        ' its own value as TipoEFA under Basico/EFAEB.
        If lista(0) = 99 Then

            XmlEnsinoMatricula = New XElement("EnsinoMatricula", _
                                            New XElement("Secundario", _
                                                New XElement("EFA", _
                                                    New XElement("TipoEFA", "1"), _
                                                    New XElement("Curso", Curso))))


        Else

            XmlEnsinoMatricula = New XElement("EnsinoMatricula", _
                                           New XElement("Basico", _
                                            New XElement("EFAEB", _
                                            New XElement("TipoEFA", Tipo_Curso), _
                                            New XElement("Curso", Curso))))
        End If

        Return XmlEnsinoMatricula

    End Function


    ''' <summary>
    ''' Envia a linha correspondente ao Regular DecLIE
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RegularDecLei357(ByVal Modalidade As Integer) As XElement


        ' The modality is the only variable part of this DL357 element.
        Return New XElement("EnsinoMatricula", _
                            New XElement("Secundario", _
                                         New XElement("DL357", _
                                            New XElement("Modalidade", Modalidade))))

    End Function



End Class
