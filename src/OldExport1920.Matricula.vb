' Builds the XML fragments that describe one student in the export: the mother and guardian blocks
' and the InformacaoEscolar block for an enrolment. Matricula chooses a path from its flags,
' checking ProgramaProfissional first, then ProgramaRecorrente, then regular secondary or basic.
' On that path it asks ServicoMISI for the enrolment count and for a "#"-separated situation
' string, and maps the situation to a SituacaoActual element. It then hands the class enrolment to
' InscricaoTurma and the curriculum area to one of several builders before putting the block
' together. EncarregadoEducacao1920 reads SharedVars.AnoExportar to decide which guardian
' identification fields are always written and which get placeholder values.
Imports System.Xml.Linq
Imports InovarServices
Imports SubSonic.SubSonicExtensions
Imports InovarDal
Imports InovarDal.StoredProcedures
Imports InovarServices.UtilXml
Imports InovarServices.GLOBAL_.UtilService
Imports InovarServices.GLOBAL_
Imports InovarServices.DALDTOs
Imports InovarServices.EnsinoBasico
Imports InovarServices.EnsinoSecundario
Imports InovarProfissionalDAL
Imports InovarRecorrenteDAL

Partial Public Class OldExport1920


    ''' <summary>
    ''' Wraps the five mother attributes in a Mae element in a fixed child order, with no checks or
    ''' trimming.
    ''' </summary>
    Function Mae(naturalidade As String, nacionalidade As String, formacaoAcademica As String,
                        profissao As String, situacaoEmprego As String) As XElement

        Return <Mae>
                   <Naturalidade><%= naturalidade %></Naturalidade>
                   <Nacionalidade><%= nacionalidade %></Nacionalidade>
                   <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                   <Profissao><%= profissao %></Profissao>
                   <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
               </Mae>
    End Function

    ''' <summary>
    ''' Builds the full guardian element, including identification, NIF and contact data. Which
    ''' identification children appear, and whether empty NIF and address codes are replaced,
    ''' depends on SharedVars.AnoExportar.
    ''' </summary>
    Function EncarregadoEducacao1920(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String, nome As String,
                                     tipoBI As String, digitoControloBI As String, BI As String, dataNascimento As Date, sexo As String, nif As String, morada As String, cpCompleto As String,
                                     codFreguesia As String, codConcelho As String, codDistrito As String, telefone As String, email As String) As XElement

        ' listaDados holds the BI, DataNascimento and Sexo elements so they can be spliced, in
        ' that order, between Nome and NIF in the returned element.
        Dim usrv As New UtilService
        Dim listaDados As New List(Of XElement)

        'Create the common elements to be added depending on Year
        If SharedVars.AnoExportar >= 2019 Then

            ' From 2019 on, BI, DataNascimento and Sexo are always written, even when their values
            ' are empty or the date is the default.
            listaDados.Add(<BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>>
                               <%= BI %>
                           </BI>)


            listaDados.Add(<DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>)

            listaDados.Add(<Sexo><%= sexo %></Sexo>)

        Else

            ' Before 2019, BI is written only when there is a number and the document type
            ' converts to a positive integer.
            If Not String.IsNullOrEmpty(BI) AndAlso usrv.CInteger(tipoBI) > 0 Then
                listaDados.Add(<BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>>
                                   <%= BI %>
                               </BI>)
            End If

            ' The year check drops the default Date (year 1) and anything up to 1900, so an unset
            ' birth date writes no element.
            If dataNascimento.Year > 1900 Then
                listaDados.Add(<DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>)
            End If

            If Not String.IsNullOrEmpty(sexo) Then
                listaDados.Add(<Sexo><%= sexo %></Sexo>)
            End If

        End If


        'ALteração 2020
        'Para casos em que o valor é opcional (NIF, codigoFreguesia, codigoConcelho, codigoDistrito)
        'Tem que ser passado um valor dummy consoante o ano de exportação, seguindo a seguinte regra:
        'Ano 2018 e...
        '   NIF Inválido: '999999999' (validação pela DGE é feita nesta vers
        '   Freguesia que não está ligada a uma Lib: '000000'
        '   Concelho que não está ligado a uma Lib: '0000'
        '   Distrito que não está ligado a uma Lib: '00'

        Dim codFregEE As String = codFreguesia
        ' The address codes are copied into local variables so the placeholder rule below can
        ' replace them without touching the parameters.
        Dim codConcelhoEE As String = codConcelho
        Dim codDistritoEE As String = codDistrito
        ' The placeholders apply only when the export year is exactly 2018. In any other year,
        ' empty codes and short NIFs are sent as they are.
        If SharedVars.AnoExportar = 2018 Then
            ' A NIF that converts to 0 or has fewer than nine characters is replaced, e.g. "12345"
            ' becomes "999999999"; the empty address codes become "000000", "0000" and "00".
            If usrv.CInteger(nif) = 0 OrElse nif.Length < 9 Then nif = "999999999"
            codFregEE = If(Not String.IsNullOrEmpty(codFreguesia), codFreguesia, "000000")
            codConcelhoEE = If(Not String.IsNullOrEmpty(codConcelho), codConcelho, "0000")
            codDistritoEE = If(Not String.IsNullOrEmpty(codDistrito), codDistrito, "00")
        End If

        ' Naturalidade and Nacionalidade are trimmed, and the phone number goes through CInteger,
        ' so it is written as a number rather than the raw text.
        Return <EncarregadoEducacao>
                   <Parentesco><%= parentesco %></Parentesco>
                   <DadosEE>
                       <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                       <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                       <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                       <Profissao><%= profissao %></Profissao>
                       <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
                       <Nome><%= nome %></Nome>
                       <%= listaDados %>
                       <NIF><%= nif %></NIF>
                       <Contacto>
                           <Residencia>
                               <Morada><%= morada %></Morada>
                               <CodigoPostal><%= cpCompleto %></CodigoPostal>
                               <Freguesia><%= codFregEE %></Freguesia>
                               <Concelho><%= codConcelhoEE %></Concelho>
                               <Distrito><%= codDistritoEE %></Distrito>
                           </Residencia>
                           <Telefone><%= usrv.CInteger(telefone) %></Telefone>
                           <Email><%= email %></Email>
                       </Contacto>
                   </DadosEE>
               </EncarregadoEducacao>


    End Function
    ''' <summary>
    ''' Overload that writes only the relationship and the five DadosEE attributes, with no
    ''' identification, NIF or contact data.
    ''' </summary>
    Function EncarregadoEducacao(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String) As XElement
        Return <EncarregadoEducacao>
                   <Parentesco><%= parentesco %></Parentesco>
                   <DadosEE>
                       <Naturalidade><%= naturalidade %></Naturalidade>
                       <Nacionalidade><%= nacionalidade %></Nacionalidade>
                       <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                       <Profissao><%= profissao %></Profissao>
                       <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
                   </DadosEE>
               </EncarregadoEducacao>
    End Function


    ''' <summary>
    ''' Smallest overload: only the relationship, with no DadosEE child.
    ''' </summary>
    Function EncarregadoEducacao(parentesco As String) As XElement
        Return <EncarregadoEducacao>
                   <Parentesco><%= parentesco %></Parentesco>
               </EncarregadoEducacao>
    End Function

    ''' <summary>
    ''' Builds the InformacaoEscolar element for one enrolment. It covers the enrolment count, the
    ''' current situation, an optional transfer destination, the curriculum area and the class
    ''' enrolments from InscricaoTurma.
    ''' </summary>
    Function Matricula(ProgramaProfissional As Boolean, ProgramaRecorrente As Boolean, Secundario As Boolean, IDAno As Integer, idAnoNaTurmaMatricula As Integer, IDMatricula As Integer, IDTurma As Integer, CodigoTurmaMisi As String, CodigoEscola As String,
                       IDAluno As Integer, AnoLectivo As Integer, MomentoExportacao As Integer, DataInicioAnoLectivo As Date, DataFimAnoLectivo As Date,
                       DataMaxima As String, TrabEstudante As Boolean, EscalaoAse As Integer, NEE As Boolean, Despacho_50 As Integer, CodCursoProfissional_ME As Integer, CurriculoAlterantivo As Boolean,
                       ListaClassificacoesBasico As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
                       ListaClassificacoesSecundario As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltasSecundario As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                       ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                       alunoPIEF As Boolean, ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), acores As Boolean, reduzTurma As Integer, aec As Boolean) As XElement

        ' Starts at 1, but each branch below overwrites it with the service count, which is then
        ' capped.
        Dim numerMatriculasAluno As Integer = 1    'Count de matriculas do Aluno no ano lectivo
        Dim listaValoresSituacaoMatricula() As String = Nothing
        Dim dataSituacaoActual As String = ""
        Dim antecedentesPlenitudeEscolarDataAlteracao As String = "", momentoIngressaoEB As String = ""
        ' Value of MomentoExportacao that marks the end of the last period; it is the same value
        ' the Select below maps to "P3".
        Const FINALULTIMAPERIODO As Integer = 4


        ' Maps the export moment to a period code: 2 gives "P1", 3 gives "P2" and 4 gives "P3".
        ' Any other moment leaves an empty string, which is still passed to InscricaoTurma.
        Select Case MomentoExportacao
            Case 2
                momentoIngressaoEB = "P1"
            Case 3
                momentoIngressaoEB = "P2"
            Case 4
                momentoIngressaoEB = "P3"
        End Select


        'Devemos obter a data da alteração à situação
        If ProgramaProfissional Then

            'Numero de Matriculas no mesmo ano de todas as turmas do mesmo curso
            numerMatriculasAluno = ServicoMISI.DaNumeroMatriculasAlunosProfissional(IDAluno, IDAno, IDTurma)

            ' The situation string is split on "#". Part 0 is the numeric situation code and part
            ' 1 its date; transfers out also use part 2 as the text and part 3 as the destination.
            listaValoresSituacaoMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula, DataMaxima), "#")

        ElseIf ProgramaRecorrente Then

            'Numero de Matriculas no mesmo ano de todas as turmas do mesmo curso
            numerMatriculasAluno = ServicoMISI.DaNumeroMatriculasAlunosRecorrente(IDAluno, IDAno, IDTurma)

            listaValoresSituacaoMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula, DataMaxima), "#")

        Else

            'Numero de Matriculas no mesmo ano para mesmo Aluno

            numerMatriculasAluno = ServicoMISI.DaNumeroMatriculasAlunos(IDAluno, IDMatricula, IDAno)
            ' Regular enrolments share one count query but use different situation queries for
            ' secondary and basic.
            If Secundario Then
                listaValoresSituacaoMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaSecundario(IDMatricula, DataMaxima), "#")
            Else
                listaValoresSituacaoMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaAluno(IDMatricula, DataMaxima), "#")
            End If
        End If

        ' The count is capped at 5, so 7 enrolments in the year are written as 5.
        If numerMatriculasAluno > 5 Then numerMatriculasAluno = 5 'MOntante máximo para exportacao MISI

        Dim antecedentes As XElement = Nothing
        Dim antecedentesNoutraEscola As XElement = Nothing
        ' Part 0 of the situation string is converted to an integer and compared with the
        ' situation enum to choose the SituacaoActual code and date.
        Select Case CInt(listaValoresSituacaoMatricula(0))
            ' An active enrolment has three cases: the final export moment, which works out the
            ' end-of-year result; PIEF students; and everyone else, who get code 1.
            Case ListaSituacoesMatriculaEnum.Ativo

                'Definicao especial para Alunos Concluintes do Basico
                If MomentoExportacao = FINALULTIMAPERIODO Then

                    Dim codigoMisiSituacao As Integer = 0
                    Dim dataAnota As Date
                    ' Professional: the code comes from the course-completion query. The date is
                    ' the end of the school year unless the course is complete and the
                    ' qualification record for this enrolment has a certificate date.
                    If ProgramaProfissional Then
                        codigoMisiSituacao = ServicoMISI.DaCodMISISituacaoMatriculaConcluiuCurso(IDMatricula, IDTurma)
                        dataAnota = DataFimAnoLectivo
                        If codigoMisiSituacao = ListaCodigosMISISituacaoFinalCurso.Concluido Then
                            Dim habilitacao = New InovarProfissionalDAL.DAL.Habilitacao(InovarProfissionalDAL.DAL.Habilitacao.Columns.Fk_Matricula, IDMatricula)
                            If habilitacao.DataCartaCursoHasValue Then
                                dataAnota = habilitacao.DataCartaCurso
                            End If
                        End If
                    ElseIf ProgramaRecorrente Then
                        ' Recurrent: same as professional, but the qualification is looked up by
                        ' student, and a certificate date of 1900-01-01 is treated as unset.
                        codigoMisiSituacao = ServicoMISI.DaCodMISISituacaoMatriculaConcluiuCursoRecorrente(IDMatricula, IDTurma)
                        dataAnota = DataFimAnoLectivo
                        If codigoMisiSituacao = ListaCodigosMISISituacaoFinalCurso.Concluido Then
                            Dim habilitacao = New InovarRecorrenteDAL.DAL.HabilitacoesRecorrente(InovarRecorrenteDAL.DAL.HabilitacoesRecorrente.Columns.Fk_Aluno, IDAluno)
                            If habilitacao.DataCartaCursoHasValue AndAlso habilitacao.DataCartaCurso <> New Date(1900, 1, 1) Then
                                dataAnota = habilitacao.DataCartaCurso
                            End If
                        End If
                    ElseIf Secundario Then
                        ' Secondary: both the code and the date come from the secondary service's
                        ' situation check at the end of the year.
                        Dim situacaoAluno = New EnsinoSecundario.MISIService().VerificaSituacaoAluno(IDMatricula, DataFimAnoLectivo)
                        codigoMisiSituacao = situacaoAluno.CodigoSituacaoMISI
                        dataAnota = situacaoAluno.DataSituacao
                    Else
                        ' Basic: the code comes from the year-progression check, and the date is
                        ' always the end of the school year.
                        codigoMisiSituacao = ServicoMISI.VerificaAlunoTransitaAno_Basico(IDMatricula)
                        dataAnota = DataFimAnoLectivo
                    End If

                    ' The annotation date is formatted by UtilXml.FormataData and the MISI code
                    ' becomes the element text.
                    antecedentes = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(dataAnota) %>><%= codigoMisiSituacao %></SituacaoActual>
                ElseIf alunoPIEF Then

                    ' DataMaxima is passed to the PIEF check only from school year 2012 on;
                    ' earlier years pass an empty string.
                    Dim resultPair As Tuple(Of Integer, String) = ServicoMISI.VerificaAlunoTransitaAno_PIEF(IDMatricula, If(AnoLectivo >= 2012, DataMaxima, ""))
                    Dim codigoMISIDevolver As Integer = resultPair.Item1
                    dataSituacaoActual = resultPair.Item2
                    ' A returned code of 0 becomes 1, and the date is then taken from part 1 of
                    ' the situation string.
                    If codigoMISIDevolver = 0 Then
                        codigoMISIDevolver = 1
                        dataSituacaoActual = listaValoresSituacaoMatricula(1)
                    End If

                    'Pode ter havido só uma anotação
                    If dataSituacaoActual = "" Then dataSituacaoActual = DataMaxima
                    ' If the date is still empty, DataMaxima was used instead, so the PIEF element
                    ' always has a date attribute.
                    antecedentes = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(dataSituacaoActual) %>><%= codigoMISIDevolver %></SituacaoActual>
                Else
                    ' Any other active enrolment is written with code 1, dated from part 1 of the
                    ' situation string, or today's date, turned into a string, when that part is
                    ' empty.
                    dataSituacaoActual = listaValoresSituacaoMatricula(1)
                    'Pode ter havido só uma anotaçãod
                    If dataSituacaoActual = "" Then dataSituacaoActual = Date.Now.Date
                    antecedentes = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(dataSituacaoActual) %>>1</SituacaoActual>
                End If


            ' Cancelled enrolments are written as code 6, using the same rule of falling back to
            ' DataMaxima when there is no date.
            Case ListaSituacoesMatriculaEnum.Anulada
                dataSituacaoActual = listaValoresSituacaoMatricula(1)
                'Pode ter havido só uma anotaçãod
                If dataSituacaoActual = "" Then dataSituacaoActual = DataMaxima
                antecedentes = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(dataSituacaoActual) %>>6</SituacaoActual>

            ' Withdrawn students are written as code 7, with the same date fallback.
            Case ListaSituacoesMatriculaEnum.Desistente
                dataSituacaoActual = listaValoresSituacaoMatricula(1)
                'Pode ter havido só uma anotaçãod
                If dataSituacaoActual = "" Then dataSituacaoActual = DataMaxima
                antecedentes = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(dataSituacaoActual) %>>7</SituacaoActual>

            ' A transfer out is written as code 8 and also produces a TransferidoPara element.
            Case ListaSituacoesMatriculaEnum.RegistoTransferidoPara
                dataSituacaoActual = listaValoresSituacaoMatricula(1)
                'Pode ter havido só uma anotaçãod
                If dataSituacaoActual = "" Then dataSituacaoActual = DataMaxima
                antecedentes = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(dataSituacaoActual) %>>8</SituacaoActual>
                ' TransferidoPara takes its text from part 2 and its Destino attribute from part 3
                ' of the situation string.
                antecedentesNoutraEscola = <TransferidoPara Destino=<%= listaValoresSituacaoMatricula(3) %>><%= listaValoresSituacaoMatricula(2) %></TransferidoPara>

            ' Course completion is written as code 10 with no DataAnotacao attribute.
            Case ListaSituacoesMatriculaEnum.Conclui_Curso
                antecedentes = <SituacaoActual>10</SituacaoActual>

                'Inclui as irregulares
            Case ListaSituacoesMatriculaEnum.Transferido, ListaSituacoesMatriculaEnum.Excluido_Faltas
                dataSituacaoActual = listaValoresSituacaoMatricula(1)
                'Pode ter havido só uma anotaçãod
                If dataSituacaoActual = "" Then dataSituacaoActual = DataMaxima
                antecedentes = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(dataSituacaoActual) %>><%= listaValoresSituacaoMatricula(0) %></SituacaoActual>

            ' Same output as the previous case: the raw code, with the DataMaxima fallback for the
            ' date.
            Case ListaSituacoesMatriculaEnum.Erro_Internet
                dataSituacaoActual = listaValoresSituacaoMatricula(1)
                'Pode ter havido só uma anotaçãod
                If dataSituacaoActual = "" Then dataSituacaoActual = DataMaxima
                antecedentes = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(dataSituacaoActual) %>><%= listaValoresSituacaoMatricula(0) %></SituacaoActual>

            ' dataSituacaoActual is still empty at this point, because only the other branches set
            ' it. Every unmatched situation is therefore written as code 1 dated DataMaxima.
            Case Else 'Anulada por actualizacao
                If dataSituacaoActual = "" Then dataSituacaoActual = DataMaxima
                antecedentes = <SituacaoActual DataAnotacao=<%= UtilXml.FormataData(dataSituacaoActual) %>>1</SituacaoActual>


        End Select


        'Usa mesma funcao para criar os nós comuns tanto do EB como secundário


        Dim listaXinscricaoTurma As List(Of XElement) = InscricaoTurma(momentoIngressaoEB, IDTurma, IDMatricula, IDAluno,
                                                               CodigoTurmaMisi, IDAno, UtilService.CDateMinha(DataMaxima),
                                                               ListaClassificacoesBasico, ListaClassificacoesSecundario,
                                                               ProgramaProfissional, ProgramaRecorrente, ListaFaltasSecundario, ListaFaltasProfissional, ListaFaltasRecorrente, ListaTurmaAgrupadasMISI, acores)

        'Área do curso Profissional
        Dim codAreaCiur As XElement = Nothing

        ' Professional and recurrent curricula come from the course code; the recurrent one also
        ' needs the student's regime and is given IDAno minus 4.
        If ProgramaProfissional Then
            codAreaCiur = SecundarioProfissional(IDAno, CodCursoProfissional_ME)
        ElseIf ProgramaRecorrente Then
            Dim IdRegime As Integer = DaRegimeAlunoRecorrente(IDMatricula)
            codAreaCiur = SecundarioRecorrente(CodCursoProfissional_ME, IdRegime, IDAno - 4)
        Else
            ' For regular enrolments, a CEF year is checked first, so it takes priority over the
            ' vocational flag that VerificaNivelPeloAno returns for the same year.
            Dim turmaService As New TurmaServiceNovoLayout()
            Dim dicionarios As Dictionary(Of NivelEnsino, Boolean) = turmaService.VerificaNivelPeloAno(IDAno)
            Dim isVocacional = dicionarios(NivelEnsino.Vocacional)
            If UtilService.VerificaSeAnoCEF(IDAno) Then
                codAreaCiur = RegularCEF(IDTurma, IDAno)

                'Se não for vocacional será da regular
            ElseIf isVocacional Then
                codAreaCiur = RegularVocacional(IDTurma, IDAno)
            Else
                ' Within the regular path, secondary is checked before PIEF. PIEF uses the year of
                ' the class the student is enrolled in rather than IDAno.
                If Secundario Then
                    codAreaCiur = RegularSecundario(IDAno, IDTurma, IDMatricula, UtilService.CDateMinha(DataMaxima))
                ElseIf alunoPIEF Then
                    codAreaCiur = RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)
                Else

                    ' The basic enrolment record is loaded only to check the integrated
                    ' artistic-education flag; all other basic enrolments use the generic
                    ' RegularEB area for the year.
                    Dim matriculaBO = New InovarDal.DALENSINOBASICO.Matricula(IDMatricula)

                    ' When codAreaCiur or antecedentesNoutraEscola is still Nothing, the returned
                    ' InformacaoEscolar simply has no element at that position, because the
                    ' embedded value adds nothing.
                    If matriculaBO.EnsinoArtisticoIntegrado Then
                        codAreaCiur = RegularEBEnsinoArticuladoIntegrado(IDMatricula)
                    Else
                        'Corresponde ao regular do Ens Basico
                        codAreaCiur = RegularEB(IDAno)
                    End If

                End If
            End If

        End If

        'Agrupa informacao da turma
        Return <InformacaoEscolar>
                   <Escola><%= CodigoEscola %></Escola>
                   <%= codAreaCiur %>
                   <NumeroMatriculas><%= numerMatriculasAluno %></NumeroMatriculas>
                   <%= antecedentes %>
                   <%= antecedentesNoutraEscola %>
                   <TrabEstudante><%= UtilXml.ConvertBooleanParaTexto(TrabEstudante) %></TrabEstudante>
                   <BeneficiarioSASE><%= EscalaoAse %></BeneficiarioSASE>
                   <NecessidadesEspeciais ReduzTurma=<%= reduzTurma %>><%= UtilXml.ConvertBooleanParaTexto(NEE) %></NecessidadesEspeciais>
                   <CurriculoAlternativo><%= UtilXml.ConvertBooleanParaTexto(CurriculoAlterantivo) %></CurriculoAlternativo>
                   <AEC><%= UtilXml.ConvertBooleanParaTexto(aec) %></AEC>
                   <InscricaoTurmas>
                       <%= listaXinscricaoTurma %>
                   </InscricaoTurmas>
               </InformacaoEscolar>


    End Function
End Class
