' Builds the XML fragments of a student enrolment export: a Mae element, EncarregadoEducacao
' elements at three levels of detail, and the InformacaoEscolar block of an enrolment. Matricula
' chooses its data source by programme: professional, then recurrent, then regular (secondary or
' basic). It splits a '#'-separated situation string returned by ServicoMISI and turns its first
' field into a SituacaoActual element with a DataAnotacao date. It then asks other members of the
' partial class for the turma inscriptions and the course element, and appends everything in a
' fixed order. Matricula_0M is a reduced variant that emits only the course element and an active
' situation.
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports InovarServices.DALDTOs

Partial Public Class OldExport

    ''' <summary>
    ''' Writes the five values in this order and untrimmed, whereas EncarregadoEducacao1920 trims
    ''' naturalidade and nacionalidade.
    ''' </summary>
    Function Mae(naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String) As XElement
        Dim elementoMae = New XElement("Mae")
        elementoMae.Add(New XElement("Naturalidade", naturalidade))
        elementoMae.Add(New XElement("Nacionalidade", nacionalidade))
        elementoMae.Add(New XElement("FormacaoAcademica", formacaoAcademica))
        elementoMae.Add(New XElement("Profissao", profissao))
        elementoMae.Add(New XElement("SituacaoEmprego", situacaoEmprego))

        Return elementoMae
    End Function
    ''' <summary>
    ''' Builds EncarregadoEducacao with Parentesco and a DadosEE that holds identity data, a BI
    ''' element and a Contacto block. No return type is declared, so callers receive the element
    ''' typed as Object.
    ''' </summary>
    Function EncarregadoEducacao1920(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String, _
                                     nome As String, tipoBI As String, digitoControloBI As String, BI As String, dataNascimento As Date, _
                                     sexo As String, nif As String, morada As String, cpCompleto As String, codFreguesia As String, codConcelho As String, codDistrito As String, telefone As String, email As String)
        'Parentesco>P/F1</Parentesco>"
        '<DadosEE>                        
        Dim elementoEE = New XElement("EncarregadoEducacao")
        elementoEE.Add(New XElement("Parentesco", parentesco))
        Dim DadosEE = New XElement("DadosEE")

        ' Only these two values are trimmed; every other value is written exactly as passed in.
        DadosEE.Add(New XElement("Naturalidade", Trim(naturalidade)))
        DadosEE.Add(New XElement("Nacionalidade", Trim(nacionalidade)))
        DadosEE.Add(New XElement("FormacaoAcademica", formacaoAcademica))
        DadosEE.Add(New XElement("Profissao", profissao))
        DadosEE.Add(New XElement("SituacaoEmprego", situacaoEmprego))
        DadosEE.Add(New XElement("Nome", nome))
        ' The BI number is the element text, and the document type and check digits are attributes
        ' of the same element.
        DadosEE.Add(<BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>><%= BI %></BI>)
        ' XElement writes a Date in xs:dateTime form, so 2001-05-03 is written as
        ' 2001-05-03T00:00:00 and not as a date-only value.
        DadosEE.Add(New XElement("DataNascimento", dataNascimento))
        DadosEE.Add(New XElement("Sexo", sexo))
        DadosEE.Add(New XElement("NIF", nif))

        ' Residencia sits inside Contacto ahead of Telefone and Email, and the freguesia, concelho
        ' and distrito codes are written as given.
        Dim elemCont = New XElement("Contacto")
        Dim elemRes = New XElement("Residencia")
        elemRes.Add(New XElement("Morada", morada))
        elemRes.Add(New XElement("CodigoPostal", cpCompleto))
        elemRes.Add(New XElement("Freguesia", codFreguesia))
        elemRes.Add(New XElement("Concelho", codConcelho))
        elemRes.Add(New XElement("Distrito", codDistrito))

        elemCont.Add(elemRes)
        elemCont.Add(New XElement("Telefone", telefone))
        elemCont.Add(New XElement("Email", email))

        DadosEE.Add(elemCont)

        elementoEE.Add(DadosEE)

        Return elementoEE
    End Function
    ''' <summary>
    ''' This overload carries only the origin, education and employment fields in DadosEE, with no
    ''' name, BI or contact data.
    ''' </summary>
    Function EncarregadoEducacao(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String) As XElement
        '<EncarregadoEducacao>
        '      <Parentesco>P/F1</Parentesco>"
        Dim elementoEE = New XElement("EncarregadoEducacao")
        elementoEE.Add(New XElement("Parentesco", parentesco))

        Dim DadosEE = New XElement("DadosEE")
        DadosEE.Add(New XElement("Naturalidade", naturalidade))
        DadosEE.Add(New XElement("Nacionalidade", nacionalidade))
        DadosEE.Add(New XElement("FormacaoAcademica", formacaoAcademica))
        DadosEE.Add(New XElement("Profissao", profissao))
        DadosEE.Add(New XElement("SituacaoEmprego", situacaoEmprego))

        elementoEE.Add(DadosEE)

        Return elementoEE
    End Function
    ''' <summary>
    ''' This overload has only Parentesco and no DadosEE.
    ''' </summary>
    Function EncarregadoEducacao(parentesco As String) As XElement
        '<EncarregadoEducacao>
        '      <Parentesco>P/F1</Parentesco>"
        Dim elementoEE = New XElement("EncarregadoEducacao")
        elementoEE.Add(New XElement("Parentesco", parentesco))

        Return elementoEE
    End Function
    Function Matricula(ProgramaProfissional As Boolean, ProgramaRecorrente As Boolean, Secundario As Boolean, IDAno As Integer, idAnoNaTurmaMatricula As Integer, IDMatricula As Integer, IDTurma As Integer, CodigoTurmaMisi As String, CodigoEscola As String, IDAluno As Integer, AnoLectivo As Integer, MomentoExportacao As Integer, DataInicioAnoLectivo As Date, DataFimAnoLectivo As Date, DataMaxima As String, TrabEstudante As Boolean, EscalaoAse As Integer, NEE As Boolean, Despacho_50 As Integer, CodCursoProfissional_ME As Integer, CurriculoAlterantivo As Boolean, ListaClassificacoesBasico As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaClassificacoesSecundario As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltasSecundario As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)), alunoPIEF As Boolean, ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), acores As Boolean, reduzTurma As Integer, aec As Boolean, cei As Boolean) As XElement
        Dim NumeroMatriculas = 1
        Dim arrayMatricula() As String = Nothing

        ' Starts empty, and nothing sets it before the Select below, so the Case Else branch
        ' always falls back to DataMaxima.
        Dim dataAnotacao = "" '-1;1;-1#2014-02-03;2;-1#2014-03-08;3;-1#2014-07-04"
        Dim strEstado = ""
        ' Moments 2, 3 and 4 map to P1, P2 and P3. Any other moment leaves strEstado empty, and it
        ' is passed that way to InscricaoTurma.
        Select Case MomentoExportacao
            Case 2
                strEstado = "P1"
            Case 3
                strEstado = "P2"
            Case 4
                strEstado = "P3"
        End Select

        ' Professional takes precedence over recurrent when both flags are set. Each branch sets
        ' both the enrolment count and the split situation fields. Field 0 is the situation code,
        ' field 1 the annotation date, and fields 2 and 3 the transfer data.
        If ProgramaProfissional Then
            NumeroMatriculas = ServicoMISI.DaNumeroMatriculasAlunosProfissional(IDAluno, IDAno, IDTurma)
            arrayMatricula = Microsoft.VisualBasic.Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula, DataMaxima), "#")
        ElseIf ProgramaRecorrente Then
            NumeroMatriculas = ServicoMISI.DaNumeroMatriculasAlunosRecorrente(IDAluno, IDAno, IDTurma)
            arrayMatricula = Microsoft.VisualBasic.Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula, DataMaxima), "#")
        Else 'Regular

            ' The regular count is keyed by matricula and ano, while the professional and
            ' recurrent counts are keyed by ano and turma.
            NumeroMatriculas = ServicoMISI.DaNumeroMatriculasAlunos(IDAluno, IDMatricula, IDAno)

            If Secundario = True Then
                arrayMatricula = Microsoft.VisualBasic.Split(ServicoMISI.DaValoresSituacaoMatriculaSecundario(IDMatricula, DataMaxima), "#")
            Else
                arrayMatricula = Microsoft.VisualBasic.Split(ServicoMISI.DaValoresSituacaoMatriculaAluno(IDMatricula, DataMaxima), "#")
            End If
        End If

        'Se por exemplo o aluno fez cursos em anos diferentes não pode mais de 5 matriculas
        If NumeroMatriculas > 5 Then
            ' For example, a count of 7 is exported as 5.
            NumeroMatriculas = 5
        End If

        Dim situacaoActual As XElement = Nothing
        Dim transferidoPara As XElement = Nothing

        ' Field 0 must convert to an integer. It picks the situation code and decides which of the
        ' other fields are read.
        Select Case CInt(arrayMatricula(0))
            Case 1 'Ativo   - Está matriculado
                ' At moment 4 an active enrolment is resolved to its end-of-year outcome. At other
                ' moments it is exported as active (1).
                If (MomentoExportacao = 4) Then ' Transitou de ano
                    Dim codSituacao = 0
                    Dim dataSituacao As Date

                    If ProgramaProfissional Then
                        codSituacao = ServicoMISI.DaCodMISISituacaoMatriculaConcluiuCurso(IDMatricula, IDTurma)
                        dataSituacao = DataFimAnoLectivo

                        ' For situation code 4, the course certificate date replaces the
                        ' end-of-year date when one is stored; otherwise DataFimAnoLectivo
                        ' remains.
                        If (codSituacao = 4) Then
                            Dim hab = New InovarProfissionalDAL.DAL.Habilitacao(InovarProfissionalDAL.DAL.Habilitacao.Columns.Fk_Matricula, IDMatricula)
                            If hab.DataCartaCursoHasValue Then
                                dataSituacao = hab.DataCartaCurso
                            End If
                        End If

                    ElseIf ProgramaRecorrente Then
                        codSituacao = ServicoMISI.DaCodMISISituacaoMatriculaConcluiuCursoRecorrente(IDMatricula, IDTurma)
                        dataSituacao = DataFimAnoLectivo

                        If (codSituacao = 4) Then
                            ' The recurrent record is looked up by aluno, while the professional
                            ' one is looked up by matricula.
                            Dim hab = New InovarRecorrenteDAL.DAL.HabilitacoesRecorrente(InovarRecorrenteDAL.DAL.HabilitacoesRecorrente.Columns.Fk_Aluno, IDAluno)
                            ' A stored 1900-01-01 counts as no date, so DataFimAnoLectivo is kept.
                            If hab.DataCartaCursoHasValue AndAlso hab.DataCartaCurso <> New Date(1900, 1, 1) Then
                                dataSituacao = hab.DataCartaCurso
                            End If
                        End If
                    Else
                        If Secundario Then
                            Dim situacao As DTOSituacaoAlunoMISI

                            ' For secondary, both the code and the date come from this one call,
                            ' evaluated at the end of the school year.
                            situacao = New InovarServices.EnsinoSecundario.MISIService().VerificaSituacaoAluno(IDMatricula, DataFimAnoLectivo)
                            codSituacao = situacao.CodigoSituacaoMISI
                            dataSituacao = situacao.DataSituacao
                        Else
                            ' For basic, the code comes from the transition check and the date is
                            ' always the end of the school year.
                            codSituacao = ServicoMISI.VerificaAlunoTransitaAno_Basico(IDMatricula)
                            dataSituacao = DataFimAnoLectivo
                        End If
                    End If

                    situacaoActual = New XElement("SituacaoActual", New XAttribute("DataAnotacao", UtilXml.FormataData(dataSituacao)), codSituacao)

                ElseIf alunoPIEF Then
                    ' DataMaxima is passed only for school years from 2012 onward; earlier years
                    ' pass an empty string. Item1 is the code and Item2 the date text. For
                    ' example, (0, "") with an empty field 1 becomes code 1 dated DataMaxima.
                    Dim situacaoPIEF = ServicoMISI.VerificaAlunoTransitaAno_PIEF(IDMatricula, If(AnoLectivo >= 2012, DataMaxima, ""))
                    Dim codSituacao = situacaoPIEF.Item1
                    dataAnotacao = situacaoPIEF.Item2
                    If codSituacao = 0 Then
                        codSituacao = 1
                        dataAnotacao = arrayMatricula(1)
                    End If
                    If dataAnotacao = "" Then
                        dataAnotacao = DataMaxima
                    End If
                    situacaoActual = New XElement("SituacaoActual", New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(dataAnotacao))), codSituacao)
                Else
                    ' Outside moment 4 and PIEF, the enrolment is reported as active and dated by
                    ' field 1. If that field is empty, today's date goes through a string and back
                    ' through CDate.
                    dataAnotacao = arrayMatricula(1)
                    If dataAnotacao = "" Then
                        dataAnotacao = Date.Now.Date
                    End If
                    situacaoActual = New XElement("SituacaoActual", New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(dataAnotacao))), "1")
                End If
            ' Codes 6, 7, 8, 9, 11 and 15 follow the same pattern: take the date from field 1, or
            ' DataMaxima if field 1 is empty.
            Case 6 ' *BDadeFiliar
                dataAnotacao = arrayMatricula(1)
                If dataAnotacao = "" Then
                    dataAnotacao = DataMaxima
                End If
                situacaoActual = New XElement("SituacaoActual", New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(dataAnotacao))), "6")
            Case 7 ' *AnuloDIP
                dataAnotacao = arrayMatricula(1)
                If dataAnotacao = "" Then
                    dataAnotacao = DataMaxima
                End If
                situacaoActual = New XElement("SituacaoActual", New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(dataAnotacao))), "7")
            Case 8 ' * Transferido
                dataAnotacao = arrayMatricula(1)
                If dataAnotacao = "" Then
                    dataAnotacao = DataMaxima
                End If
                situacaoActual = New XElement("SituacaoActual", New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(dataAnotacao))), "8")
                'TransferidoPara Preenchido
                transferidoPara = New XElement("TransferidoPara", New XAttribute("Destino", arrayMatricula(3)), arrayMatricula(2))
            Case 10 ' * Anulado
                ' Code 10 is the only case written without a DataAnotacao attribute.
                situacaoActual = New XElement("SituacaoActual", "10")
            Case 9, 11 ' *Anulado por faltas / *IndefinidaPIEF
                dataAnotacao = arrayMatricula(1)
                If dataAnotacao = "" Then
                    dataAnotacao = DataMaxima
                End If
                ' Field 0 is written back as its original text rather than as the parsed integer.
                situacaoActual = New XElement("SituacaoActual", New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(dataAnotacao))), arrayMatricula(0))
            Case 15
                dataAnotacao = arrayMatricula(1)
                If dataAnotacao = "" Then
                    dataAnotacao = DataMaxima
                End If
                situacaoActual = New XElement("SituacaoActual", New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(dataAnotacao))), arrayMatricula(0))
            ' Any unlisted code, including 0, is exported as active (1) dated DataMaxima.
            Case Else
                If dataAnotacao = "" Then
                    dataAnotacao = DataMaxima
                End If
                situacaoActual = New XElement("SituacaoActual", New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(dataAnotacao))), "1")
        End Select


        ' Built before the course element and later wrapped in InscricaoTurmas. DataMaxima is
        ' converted with CDateMinha here rather than CDate.
        Dim xInscricoesTurma = InscricaoTurma(strEstado, IDTurma, IDMatricula, IDAluno, CodigoTurmaMisi, IDAno, UtilService.CDateMinha(DataMaxima), ListaClassificacoesBasico, ListaClassificacoesSecundario, ProgramaProfissional, ProgramaRecorrente, ListaFaltasSecundario, ListaFaltasProfissional, ListaFaltasRecorrente, ListaTurmaAgrupadasMISI, acores)

        Dim infoCurso As XElement = Nothing
        If ProgramaProfissional Then
            infoCurso = SecundarioProfissional(IDAno, CodCursoProfissional_ME)
        ElseIf ProgramaRecorrente Then
            Dim regime = DaRegimeAlunoRecorrente(IDMatricula)
            ' The recurrent course element receives IDAno reduced by 4, so IDAno 10 is passed as
            ' 6.
            infoCurso = SecundarioRecorrente(CodCursoProfissional_ME, regime, IDAno - 4)
        Else
            Dim servTurmaNOVO = New InovarServices.EnsinoBasico.TurmaServiceNovoLayout
            Dim dicNivelTurma = servTurmaNOVO.VerificaNivelPeloAno(IDAno)

            ' Order matters for regular enrolments: CEF is tested first, then vocational, then
            ' secondary, then PIEF, and basic comes last. A CEF year is therefore never treated as
            ' secondary in this method.
            If InovarServices.GLOBAL_.UtilService.VerificaSeAnoCEF(IDAno) Then
                infoCurso = RegularCEF(IDTurma, IDAno)
            ElseIf dicNivelTurma(InovarServices.EnsinoBasico.NivelEnsino.ensinoVocacional) = True Then
                infoCurso = RegularVocacional(IDTurma, IDAno)
            ElseIf Secundario Then
                infoCurso = RegularSecundario(IDAno, IDTurma, IDMatricula, UtilService.CDateMinha(DataMaxima))
            ElseIf alunoPIEF Then
                infoCurso = RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)
            Else  ' Ensino Basico
                ' Loads the enrolment to choose between the integrated artistic course element and
                ' the plain basic one.
                If New InovarDal.DALENSINOBASICO.Matricula(IDMatricula).EnsinoArtisticoIntegrado Then
                    infoCurso = RegularEBEnsinoArticuladoIntegrado(IDMatricula)
                Else
                    infoCurso = RegularEB(IDAno)
                End If
            End If
        End If

        ' Children are appended in output order. XContainer.Add ignores Nothing, so
        ' TransferidoPara appears only for code 8.
        Dim escola = New XElement("InformacaoEscolar")
        escola.Add(New XElement("Escola", CodigoEscola))
        escola.Add(infoCurso)
        escola.Add(New XElement("NumeroMatriculas", NumeroMatriculas))
        escola.Add(situacaoActual)
        escola.Add(transferidoPara)
        escola.Add(New XElement("TrabEstudante", UtilXml.ConvertBooleanParaTexto(TrabEstudante)))
        escola.Add(New XElement("BeneficiarioSASE", EscalaoAse))
        ' The reduzTurma integer goes into an attribute, while NEE becomes the element text
        ' through the same boolean-to-text conversion as the flags around it.
        escola.Add(New XElement("NecessidadesEspeciais", New XAttribute("ReduzTurma", reduzTurma), UtilXml.ConvertBooleanParaTexto(NEE)))
        escola.Add(New XElement("CurriculoAlternativo", UtilXml.ConvertBooleanParaTexto(CurriculoAlterantivo)))
        escola.Add(New XElement("CurriculoEspecificoIndividual", UtilXml.ConvertBooleanParaTexto(cei)))
        escola.Add(New XElement("AEC", UtilXml.ConvertBooleanParaTexto(aec)))
        ' Whatever InscricaoTurma returned becomes the content of a single InscricaoTurmas
        ' wrapper.
        escola.Add(New XElement("InscricaoTurmas", xInscricoesTurma))

        Return escola
    End Function

    ''' <summary>
    ''' The parameter order differs from Matricula, with Secundario before ProgramaRecorrente, so
    ''' callers must match it. The situation is always reported as active (1).
    ''' </summary>
    Function Matricula_0M(ProgramaProfissional As Boolean, Secundario As Boolean, ProgramaRecorrente As Boolean, IDAno As Integer, idAnoNaTurmaMatricula As Integer, IDMatricula As Integer, IDTurma As Integer, IDAluno As Integer, AnoLectivo As Integer, DataMaxima As String, CodCursoProfissional_ME As Integer, alunoPIEF As Boolean) As XElement

        Dim arrayMatricula() As String = Nothing

        Dim dataAnotacao = "" '-1;1;-1#2014-02-03;2;-1#2014-03-08;3;-1#2014-07-04"

        If ProgramaProfissional Then
            arrayMatricula = Microsoft.VisualBasic.Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula, DataMaxima), "#")
        ElseIf ProgramaRecorrente Then
            arrayMatricula = Microsoft.VisualBasic.Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula, DataMaxima), "#")
        Else
            ' Regular secondary enrolments also use the basic situation query here, unlike
            ' Matricula, which has a separate secondary query.
            arrayMatricula = Microsoft.VisualBasic.Split(ServicoMISI.DaValoresSituacaoMatriculaAluno(IDMatricula, DataMaxima), "#")
        End If

        Dim situacaoActual As XElement = Nothing

        ' Field 0 of the situation string is ignored. Only field 1 supplies the date, and
        ' DataMaxima is used when it is empty.
        dataAnotacao = arrayMatricula(1)
        If dataAnotacao = "" Then
            dataAnotacao = DataMaxima
        End If
        situacaoActual = New XElement("SituacaoActual", New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(dataAnotacao))), "1")


        Dim infoCurso As XElement = Nothing
        If ProgramaProfissional Then
            infoCurso = SecundarioProfissional(IDAno, CodCursoProfissional_ME)

        ElseIf ProgramaRecorrente Then
            Dim regime = DaRegimeAlunoRecorrente(IDMatricula)
            infoCurso = SecundarioRecorrente(CodCursoProfissional_ME, regime, IDAno - 4)
        Else
            Dim servTurmaNOVO = New InovarServices.EnsinoBasico.TurmaServiceNovoLayout
            Dim dicNivelTurma = servTurmaNOVO.VerificaNivelPeloAno(IDAno)

            ' Here Secundario is tested before CEF and vocational, the reverse of Matricula, so
            ' the same inputs can produce a different course element.
            If Secundario Then
                infoCurso = RegularSecundario(IDAno, IDTurma, IDMatricula, UtilService.CDateMinha(DataMaxima))
            ElseIf InovarServices.GLOBAL_.UtilService.VerificaSeAnoCEF(IDAno) Then
                infoCurso = RegularCEF(IDTurma, IDAno)
            ElseIf dicNivelTurma(InovarServices.EnsinoBasico.NivelEnsino.ensinoVocacional) = True Then
                infoCurso = RegularVocacional(IDTurma, IDAno)
            ElseIf alunoPIEF Then
                infoCurso = RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)
            Else  ' Ensino Basico
                If New InovarDal.DALENSINOBASICO.Matricula(IDMatricula).EnsinoArtisticoIntegrado Then
                    infoCurso = RegularEBEnsinoArticuladoIntegrado(IDMatricula)
                Else
                    infoCurso = RegularEB(IDAno)
                End If
            End If
        End If

        ' Only the course element and the situation are written, with no school code, enrolment
        ' count or turma inscriptions.
        Dim escola = New XElement("InformacaoEscolar")
        escola.Add(infoCurso)
        escola.Add(situacaoActual)

        Return escola
    End Function
End Class
