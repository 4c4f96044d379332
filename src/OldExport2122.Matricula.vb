Imports InovarServices
Imports InovarServices.UtilXml
Imports InovarServices.GLOBAL_
Imports InovarServices.GLOBAL_.UtilService
Imports InovarServices.DALDTOs
Imports InovarServices.EnsinoSecundario
Imports InovarProfissionalDAL
Imports InovarRecorrenteDAL
Imports InovarServices.EnsinoBasico
Imports InovarDal
Imports InovarDal.DALENSINOBASICO
Imports InovarMais.Core.Extensions

Partial Public Class OldExport2122

#Region "Matricula"

    ''' <summary>
    ''' Builds one student's InformacaoEscolar element for the given export moment. It holds the
    ''' course block chosen by track, the enrolment count capped at 5, the current situation
    ''' with its date, an optional transfer destination, the flags and the class registrations.
    ''' DataMaxima is a date string and must convert with both CDate and CDateMinha.
    ''' </summary>
    Public Function Matricula(ProgramaProfissional As Boolean, ProgramaRecorrente As Boolean, Secundario As Boolean, IDAno As Integer, idAnoNaTurmaMatricula As Integer, IDMatricula As Integer, IDTurma As Integer, CodigoTurmaMisi As String, CodigoEscola As String, IDAluno As Integer, AnoLectivo As Integer, MomentoExportacao As Integer, DataInicioAnoLectivo As Date, DataFimAnoLectivo As Date, DataMaxima As String, TrabEstudante As Boolean, EscalaoAse As Integer, NEE As Boolean, Despacho_50 As Integer, CodCursoProfissional_ME As Integer, CurriculoAlterantivo As Boolean, ListaClassificacoesBasico As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaClassificacoesSecundario As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
                                             ListaFaltasSecundario As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ListaFaltasProfissional As Dictionary(Of Integer, List(Of DTOFaltasMISI)), ListaFaltasRecorrente As Dictionary(Of Integer, List(Of DTOFaltasMISI)), alunoPIEF As Boolean, ListaTurmaAgrupadasMISI As Dictionary(Of Integer, List(Of String)), acores As Boolean, reduzTurma As Integer, aec As Boolean) As XElement

        Dim Matriculas As Integer = 1
        Dim ValoresMatricula() As String = Nothing
        Dim Data As String = ""
        Dim ValorSituacao As String = ""
        ' ValorSituacao stays empty for any moment other than 2, 3 or 4 and is passed that way
        ' to InscricaoTurma.
        Select Case MomentoExportacao
            Case 2
                ValorSituacao = "P1" 'codigo da ANOT
            Case 3
                ValorSituacao = "P2" 'codigo da ANOT
            Case 4
                ValorSituacao = "P3" 'codigo da ANOT
        End Select

        If ProgramaProfissional Then
            'verifica o numero de matriculas do aluno, caso tenha enviado o máximo as 5 matriculas não insere a regiao
            Matriculas = ServicoMISI.DaNumeroMatriculasAlunosProfissional(IDAluno, IDAno, IDTurma)
            'e Calcula Momento de exportacao zero, quando aluno regressa a uma matricula anterior
            ValoresMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula, DataMaxima), "#")
        ElseIf ProgramaRecorrente Then
            Matriculas = ServicoMISI.DaNumeroMatriculasAlunosRecorrente(IDAluno, IDAno, IDTurma)
            'e Calcula Momento de exportacao zero, quando aluno regressa a uma matricula anterior
            ValoresMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula, DataMaxima), "#")
        Else
            'verifica o numero de matriculas do aluno, caso tenha enviado o máximo as 5 matriculas não insere a regiao
            Matriculas = ServicoMISI.DaNumeroMatriculasAlunos(IDAluno, IDMatricula, IDAno)
            'e Calcula Momento de exportacao zero, quando aluno regressa a uma matricula anterior
            If Secundario Then
                ValoresMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaSecundario(IDMatricula, DataMaxima), "#")
            Else
                ValoresMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaAluno(IDMatricula, DataMaxima), "#")
            End If
        End If
        'se número de matriculas é maior que o máximo permitido 
        If Matriculas > 5 Then
            ' Example: seven enrolments returned by the service are exported as
            ' NumeroMatriculas 5.
            Matriculas = 5
        End If
        Dim SituacaoActual As XElement = Nothing
        ' This stays Nothing unless the situation code is 8. A null embedded value adds
        ' nothing to an XML literal, so TransferidoPara appears only for transfers.
        Dim Destino As XElement = Nothing
        ' The service string is split on "#". Field 0 is the situation code and must convert
        ' with CInt, and field 1 is the date. Code 8 also reads fields 2 and 3. Codes 6 to 9,
        ' 11 and 15 read field 1, and so does code 1 outside moment 4, so for those the string
        ' needs at least two fields.
        Select Case CInt(ValoresMatricula(0))
            Case 1
                ' At moment 4 the situation comes from a track-specific completion check
                ' rather than field 0, and the date defaults to DataFimAnoLectivo. On the
                ' vocational and recurrent tracks only a completed course (code 4) with a
                ' certificate date replaces it. On the secondary track the date returned with
                ' the situation always replaces it.
                If MomentoExportacao = 4 Then
                    Dim Situacao As Integer = 0
                    Dim dataIntegraçao As Date = DataFimAnoLectivo
                    If ProgramaProfissional Then
                        Situacao = ServicoMISI.DaCodMISISituacaoMatriculaConcluiuCurso(IDMatricula, IDTurma)
                        If Situacao = 4 Then
                            Dim habBll As New InovarProfissionalDAL.DAL.Habilitacao(InovarProfissionalDAL.DAL.Habilitacao.Columns.Fk_Matricula, IDMatricula)
                            If habBll.DataCartaCursoHasValue Then
                                dataIntegraçao = habBll.DataCartaCurso
                            End If
                        End If
                    ElseIf ProgramaRecorrente Then
                        Situacao = ServicoMISI.DaCodMISISituacaoMatriculaConcluiuCursoRecorrente(IDMatricula, IDTurma)
                        If Situacao = 4 Then
                            ' The recurrent certificate is looked up by student, not by
                            ' enrolment as in the vocational branch.
                            Dim habBll As New InovarRecorrenteDAL.DAL.HabilitacoesRecorrente(InovarRecorrenteDAL.DAL.HabilitacoesRecorrente.Columns.Fk_Aluno, IDAluno)
                            ' 1 January 1900 counts as no date, so the end-of-year date is
                            ' kept.
                            If (habBll.DataCartaCursoHasValue AndAlso (habBll.DataCartaCurso <> New Date(1900, 1, 1))) Then
                                dataIntegraçao = habBll.DataCartaCurso
                            End If
                        End If
                    ElseIf Secundario Then
                        Dim serSecundario = New MISIService()
                        Dim situacaoAluno As DTOSituacaoAlunoMISI = serSecundario.VerificaSituacaoAluno(IDMatricula, DataFimAnoLectivo)
                        Situacao = situacaoAluno.CodigoSituacaoMISI
                        dataIntegraçao = situacaoAluno.DataSituacao
                    Else
                        ' The basic track has no certificate lookup, so DataAnotacao stays
                        ' DataFimAnoLectivo.
                        Situacao = ServicoMISI.VerificaAlunoTransitaAno_Basico(IDMatricula)
                    End If

                    SituacaoActual = New XElement("SituacaoActual")
                    SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(dataIntegraçao)))
                    SituacaoActual.Add(Situacao)
                Else
                    If alunoPIEF Then
                        ' For school years before 2012 an empty string is passed instead of
                        ' DataMaxima.
                        Dim DadosPIEF As Tuple(Of Integer, String) = ServicoMISI.VerificaAlunoTransitaAno_PIEF(IDMatricula, If(AnoLectivo >= 2012, DataMaxima, ""))
                        Dim situacao As Integer = DadosPIEF.Item1
                        Data = DadosPIEF.Item2

                        If (situacao = 0) Then
                            ' A zero from the PIEF check is exported as situation 1, dated
                            ' from field 1 of the enrolment values.
                            situacao = 1
                            Data = ValoresMatricula(1)

                        End If

                        ' Both the PIEF date and field 1 may be empty, so DataMaxima is the
                        ' last fallback and must convert with CDate.
                        If Data = "" Then Data = DataMaxima

                        SituacaoActual = New XElement("SituacaoActual")
                        SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
                        SituacaoActual.Add(situacao)
                    Else
                        'Caso seja aluno do regular tem de ter a data minima 
                        '###VALIDACAO GEI###

                        'GEI nao admite datas inferiores a 01/09/XXXX (ano lectivo)
                        'GEI nao admite datas inferiores a data da matricula
                        '###################

                        'Nova validação Termometros MISI para os alunos do ensino regular
                        'Se a matricula tenha sido efetivada depois do inicio do ano lectivo, e possivel enviar a data de matricula
                        'Esta data e a data de matricula do aluno.
                        'Se a data da matricula for anterior ao inicio do ano lectivo sao enviadas para a exportacao as datas
                        'dos restantes alunos do ano no ensino regular.

                        'Se a matricula tenha sido efetivada depois do termino do ano lectivo enviar a data da matricula do aluno
                        'Esta data e a data de matricula do aluno
                        Data = ValoresMatricula(1)
                        ' Only here, for a situation 1 student outside PIEF before moment 4,
                        ' does a missing date fall back to today. The other codes fall back to
                        ' DataMaxima. The Date is stored into a String and parsed back by
                        ' CDate, so both steps follow the current culture.
                        If Data = "" Then
                            Dim dataAgora As Date = Date.Now
                            Data = dataAgora.Date
                        End If

                        SituacaoActual = New XElement("SituacaoActual")
                        SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
                        SituacaoActual.Add("1")
                    End If
                End If
            Case 6
                '###VALIDACAO GEI###

                'GEI nao admite datas inferiores a 01/09/XXXX (ano lectivo)
                'GEI nao admite datas inferiores a data da matricula
                '###################

                'Nova validação Termometros MISI para os alunos do ensino regular
                'Se a matricula tenha sido efetivada depois do inicio do ano lectivo, e possivel enviar a data de matricula
                'Esta data e a data de matricula do aluno.
                'Se a data da matricula for anterior ao inicio do ano lectivo sao enviadas para a exportacao as datas
                'dos restantes alunos do ano no ensino regular.

                'Se a matricula tenha sido efetivada depois do termino do ano lectivo enviar a data da matricula do aluno
                'Esta data e a data de matricula do aluno
                Data = ValoresMatricula(1)
                ' Codes 6, 7, 8, 9, 11 and 15 share this rule: an empty field 1 falls back to
                ' DataMaxima, which must then convert with CDate.
                If Data = "" Then
                    Data = DataMaxima
                End If
                SituacaoActual = New XElement("SituacaoActual")
                SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
                SituacaoActual.Add("6")
            Case 7
                'Caso seja aluno do regular tem de ter a data minima 
                '###VALIDACAO GEI###

                'GEI nao admite datas inferiores a 01/09/XXXX (ano lectivo)
                'GEI nao admite datas inferiores a data da matricula
                '###################

                'Nova validação Termometros MISI para os alunos do ensino regular
                'Se a matricula tenha sido efetivada depois do inicio do ano lectivo, e possivel enviar a data de matricula
                'Esta data e a data de matricula do aluno.
                'Se a data da matricula for anterior ao inicio do ano lectivo sao enviadas para a exportacao as datas
                'dos restantes alunos do ano no ensino regular.

                'Se a matricula tenha sido efetivada depois do termino do ano lectivo enviar a data da matricula do aluno
                'Esta data e a data de matricula do aluno
                Data = ValoresMatricula(1)
                If Data = "" Then
                    Data = DataMaxima
                End If
                SituacaoActual = New XElement("SituacaoActual")
                SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
                SituacaoActual.Add("7")
            Case 8
                'Caso seja aluno do regular tem de ter a data minima 
                '###VALIDACAO GEI###

                'GEI nao admite datas inferiores a 01/09/XXXX (ano lectivo)
                'GEI nao admite datas inferiores a data da matricula
                '###################

                'Nova validação Termometros MISI para os alunos do ensino regular
                'Se a matricula tenha sido efetivada depois do inicio do ano lectivo, e possivel enviar a data de matricula
                'Esta data e a data de matricula do aluno.
                'Se a data da matricula for anterior ao inicio do ano lectivo sao enviadas para a exportacao as datas
                'dos restantes alunos do ano no ensino regular.

                'Se a matricula tenha sido efetivada depois do termino do ano lectivo enviar a data da matricula do aluno
                'Esta data e a data de matricula do aluno
                Data = ValoresMatricula(1)
                If Data = "" Then
                    Data = DataMaxima
                End If
                SituacaoActual = New XElement("SituacaoActual")
                SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
                SituacaoActual.Add("8")

                ' Field 3 becomes the Destino attribute and field 2 the element text, so the
                ' string must hold at least four fields for code 8.
                Destino = New XElement("TransferidoPara")
                Destino.Add(New XAttribute("Destino", ValoresMatricula(3)))
                Destino.Add(ValoresMatricula(2))
            Case 10

                SituacaoActual = New XElement("SituacaoActual")
                ' Code 10 is the only situation sent without a DataAnotacao attribute.
                SituacaoActual.Add("10")
            Case 9, 11
                'Caso seja aluno do regular tem de ter a data minima 
                '###VALIDACAO GEI###

                'GEI nao admite datas inferiores a 01/09/XXXX (ano lectivo)
                'GEI nao admite datas inferiores a data da matricula
                '###################

                'Nova validação Termometros MISI para os alunos do ensino regular
                'Se a matricula tenha sido efetivada depois do inicio do ano lectivo, e possivel enviar a data de matricula
                'Esta data e a data de matricula do aluno.
                'Se a data da matricula for anterior ao inicio do ano lectivo sao enviadas para a exportacao as datas
                'dos restantes alunos do ano no ensino regular.

                'Se a matricula tenha sido efetivada depois do termino do ano lectivo enviar a data da matricula do aluno
                'Esta data e a data de matricula do aluno
                Data = ValoresMatricula(1)
                If Data = "" Then
                    Data = DataMaxima
                End If
                SituacaoActual = New XElement("SituacaoActual")
                SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
                ' Codes 9 and 11 export field 0 as returned by the service, not a fixed
                ' literal, so its text goes into the XML unchanged.
                SituacaoActual.Add(ValoresMatricula(0))
            Case 15
                'Caso seja aluno do regular tem de ter a data minima 
                '###VALIDACAO GEI###

                'GEI nao admite datas inferiores a 01/09/XXXX (ano lectivo)
                'GEI nao admite datas inferiores a data da matricula
                '###################

                'Nova validação Termometros MISI para os alunos do ensino regular
                'Se a matricula tenha sido efetivada depois do inicio do ano lectivo, e possivel enviar a data de matricula
                'Esta data e a data de matricula do aluno.
                'Se a data da matricula for anterior ao inicio do ano lectivo sao enviadas para a exportacao as datas
                'dos restantes alunos do ano no ensino regular.

                'Se a matricula tenha sido efetivada depois do termino do ano lectivo enviar a data da matricula do aluno
                'Esta data e a data de matricula do aluno
                Data = ValoresMatricula(1)
                If Data = "" Then
                    Data = DataMaxima
                End If
                SituacaoActual = New XElement("SituacaoActual")
                SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
                SituacaoActual.Add(ValoresMatricula(0))
            ' Data is still the empty string set at the top on this path, so every unlisted
            ' situation code is exported as 1 dated DataMaxima, and the code returned by the
            ' service is dropped.
            Case Else
                If Data = "" Then
                    Data = DataMaxima
                End If
                SituacaoActual = New XElement("SituacaoActual")
                SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
                SituacaoActual.Add("1")
        End Select

        '##AREA DISCIPLINAR##
        Dim InscricoesListaXelement As List(Of XElement)
        ' Class registrations are built for every situation code, including transfers and code
        ' 10, and DataMaxima must convert with CDateMinha.
        InscricoesListaXelement = InscricaoTurma(ValorSituacao, IDTurma, IDMatricula, IDAluno, CodigoTurmaMisi, IDAno, CDateMinha(DataMaxima), ListaClassificacoesBasico, ListaClassificacoesSecundario, ProgramaProfissional, ProgramaRecorrente, ListaFaltasSecundario, ListaFaltasProfissional, ListaFaltasRecorrente, ListaTurmaAgrupadasMISI, acores)

        '##Informacao MISI##
        Dim InformacoesMISi As XElement = Nothing
        If ProgramaProfissional Then
            'apenas o secundario de continuação e nao regular faz sentido
            InformacoesMISi = SecundarioProfissional(IDAno, CodCursoProfissional_ME)
        ElseIf ProgramaRecorrente Then
            Dim RegimeRecorrente As Integer = DaRegimeAlunoRecorrente(IDMatricula)
            InformacoesMISi = SecundarioRecorrente(CodCursoProfissional_ME, RegimeRecorrente, IDAno - 4)
        Else
            Dim TurmaBll As New EnsinoBasico.TurmaServiceNovoLayout
            ' The EBica flag is looked up on every call of this branch, even when CEF or an
            ' earlier test wins.
            Dim EBica As Boolean = TurmaBll.VerificaNivelPeloAno(IDAno)(EnsinoBasico.NivelEnsino.EBica)

            ' The first match wins, and CEF is tested before EBica, Secundario, PIEF and
            ' integrated arts. Matricula_0M tests Secundario first, so a year that is both
            ' secondary and CEF gets a different course block there.
            If VerificaSeAnoCEF(IDAno) Then
                'caso seja aluno cef
                InformacoesMISi = RegularCEF(IDTurma, IDAno)
            ElseIf EBica Then
                'caso seja aluno do EBICA
                InformacoesMISi = RegularVocacional(IDTurma, IDAno)
            ElseIf Secundario Then
                InformacoesMISi = RegularSecundario(IDAno, IDTurma, IDMatricula, CDateMinha(DataMaxima))
            ElseIf alunoPIEF Then
                InformacoesMISi = RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)

                'Caso seja Ensino ARtistico integrado
            ElseIf New InovarDal.DALENSINOBASICO.Matricula(IDMatricula).EnsinoArtisticoIntegrado Then
                InformacoesMISi = RegularEBEnsinoArticuladoIntegrado(IDMatricula)
            Else
                'caso seja aluno do regular
                InformacoesMISi = RegularEB(IDAno)
            End If
        End If
        '<InformacaoEscolar>
        Dim InformacaoEscolar As XElement = <InformacaoEscolar>
                                                    <Escola><%= CodigoEscola %></Escola>
                                                    <%= InformacoesMISi %>
                                                    <NumeroMatriculas><%= Matriculas %></NumeroMatriculas>
                                                    <%= SituacaoActual %>
                                                    <%= Destino %>
                                                    <TrabEstudante><%= ConvertBooleanParaTexto(TrabEstudante) %></TrabEstudante>
                                                    <BeneficiarioSASE><%= EscalaoAse %></BeneficiarioSASE>
                                                    <NecessidadesEspeciais ReduzTurma=<%= reduzTurma %>><%= ConvertBooleanParaTexto(NEE) %></NecessidadesEspeciais>
                                                    <CurriculoAlternativo><%= ConvertBooleanParaTexto(CurriculoAlterantivo) %></CurriculoAlternativo>
                                                    <AEC><%= ConvertBooleanParaTexto(aec) %></AEC>
                                                    <InscricaoTurmas><%= InscricoesListaXelement %></InscricaoTurmas>
                                                </InformacaoEscolar>

        Return InformacaoEscolar
    End Function

    ' tipo de ficheiro Formação Profissional : O , 0M
    Public Function Matricula_0M(ProgramaProfissional As Boolean, Secundario As Boolean, ProgramaRecorrente As Boolean, IDAno As Integer, idAnoNaTurmaMatricula As Integer, IDMatricula As Integer, IDTurma As Integer, IDAluno As Integer, AnoLectivo As Integer, DataMaxima As String, CodCursoProfissional_ME As Integer, alunoPIEF As Boolean) As XElement

        ' Builds the reduced moment-zero block with only the course information and
        ' SituacaoActual. The situation is always exported as 1 whatever field 0 holds; only
        ' the date comes from the service string.
        Dim ValoresMatricula() As String = Nothing
        Dim Data As String = ""

        If ProgramaProfissional Then
            'e Calcula Momento de exportacao zero, quando aluno regressa a uma matricula anterior
            ValoresMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoProfissional(IDMatricula, DataMaxima), "#")
        ElseIf ProgramaRecorrente Then
            ValoresMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoRecorrente(IDMatricula, DataMaxima), "#")
        Else
            ' Secondary students also go through this lookup here, while Matricula calls
            ' DaValoresSituacaoMatriculaSecundario for them.
            ValoresMatricula = Split(ServicoMISI.DaValoresSituacaoMatriculaAluno(IDMatricula, DataMaxima), "#")
        End If

        Dim SituacaoActual As XElement = Nothing
        'Caso seja aluno do regular tem de ter a data minima 
        '###VALIDACAO GEI###

        'GEI nao admite datas inferiores a 01/09/XXXX (ano lectivo)
        'GEI nao admite datas inferiores a data da matricula
        '###################

        'Nova validação Termometros MISI para os alunos do ensino regular
        'Se a matricula tenha sido efetivada depois do inicio do ano lectivo, e possivel enviar a data de matricula
        'Esta data e a data de matricula do aluno.
        'Se a data da matricula for anterior ao inicio do ano lectivo sao enviadas para a exportacao as datas
        'dos restantes alunos do ano no ensino regular.

        'Se a matricula tenha sido efetivada depois do termino do ano lectivo enviar a data da matricula do aluno
        'Esta data e a data de matricula do aluno
        Data = ValoresMatricula(1)
        ' An empty field 1 falls back to DataMaxima, which must convert with CDate.
        If Data = "" Then
            Data = DataMaxima
        End If
        SituacaoActual = New XElement("SituacaoActual")
        SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
        SituacaoActual.Add("1")

        Dim InformacoesMISi As XElement = Nothing
        If ProgramaProfissional Then
            'apenas o secundario de continuação e nao regular faz sentido
            InformacoesMISi = SecundarioProfissional(IDAno, CodCursoProfissional_ME)
        ElseIf ProgramaRecorrente Then
            Dim RegimeRecorrente As Integer = DaRegimeAlunoRecorrente(IDMatricula)
            InformacoesMISi = SecundarioRecorrente(CodCursoProfissional_ME, RegimeRecorrente, IDAno - 4)
        Else
            Dim TurmaBll As New EnsinoBasico.TurmaServiceNovoLayout
            Dim EBica As Boolean = TurmaBll.VerificaNivelPeloAno(IDAno)(EnsinoBasico.NivelEnsino.EBica)

            ' Secundario is tested before CEF here, the reverse of the order used in
            ' Matricula.
            If Secundario Then
                InformacoesMISi = RegularSecundario(IDAno, IDTurma, IDMatricula, CDateMinha(DataMaxima))
            ElseIf VerificaSeAnoCEF(IDAno) Then
                'caso seja aluno cef
                InformacoesMISi = RegularCEF(IDTurma, IDAno)
            ElseIf EBica Then
                'caso seja aluno do EBICA
                InformacoesMISi = RegularVocacional(IDTurma, IDAno)
            ElseIf alunoPIEF Then
                InformacoesMISi = RegularPIEFEB(IDTurma, idAnoNaTurmaMatricula)

                'Caso seja Ensino ARtistico integrado
            ElseIf New InovarDal.DALENSINOBASICO.Matricula(IDMatricula).EnsinoArtisticoIntegrado Then
                InformacoesMISi = RegularEBEnsinoArticuladoIntegrado(IDMatricula)
            Else
                'caso seja aluno do regular
                InformacoesMISi = RegularEB(IDAno)
            End If
        End If
        '<InformacaoEscolar>
        Dim InformacaoEscolar As XElement = <InformacaoEscolar>
                                                    <%= InformacoesMISi %>
                                                    <%= SituacaoActual %>
                                                </InformacaoEscolar>
        Return InformacaoEscolar
    End Function

    ' tipo de Estab: Secundario / Outros vocacional etc
    ' tipo de ficheiro Formação Profissional : O , 0M
    Public Function Matricula_0M_EFA(IDMatricula As Integer, IDTurma As Integer, IDAluno As Integer, DataMaxima As String, DataLimiteMomentoZero As String, CodCursoMISI As Integer) As XElement

        Dim Data As String = ""

        ' The EFA lookup also takes the moment-zero limit. Field 1 of its result is the date,
        ' and the string needs at least two fields.
        Dim ValoresMatricula() As String = Split(ServicoMISI.DaValoresSituacaoMatriculaAlunoEFA(IDMatricula, DataMaxima, DataLimiteMomentoZero), "#")

        Dim SituacaoActual As XElement = Nothing

        'Caso seja aluno do regular tem de ter a data minima 
        '###VALIDACAO GEI###

        'GEI nao admite datas inferiores a 01/09/XXXX (ano lectivo)
        'GEI nao admite datas inferiores a data da matricula
        '###################

        'Nova validação Termometros MISI para os alunos do ensino regular
        'Se a matricula tenha sido efetivada depois do inicio do ano lectivo, e possivel enviar a data de matricula
        'Esta data e a data de matricula do aluno.
        'Se a data da matricula for anterior ao inicio do ano lectivo sao enviadas para a exportacao as datas
        'dos restantes alunos do ano no ensino regular.

        'Se a matricula tenha sido efetivada depois do termino do ano lectivo enviar a data da matricula do aluno
        'Esta data e a data de matricula do aluno
        Data = ValoresMatricula(1)
        ' For EFA an empty date falls back to DataLimiteMomentoZero, not DataMaxima, and the
        ' situation is always 1.
        If Data = "" Then
            Data = DataLimiteMomentoZero
        End If
        SituacaoActual = New XElement("SituacaoActual")
        SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
        SituacaoActual.Add("1")

        Dim InformacoesMISi As XElement = Nothing

        ' The EFA course block depends only on the class, never on the enrolment.
        InformacoesMISi = RegularEFA(IDTurma)
        '<InformacaoEscolar>
        Dim InformacaoEscolar As XElement = <InformacaoEscolar>
                                                    <%= InformacoesMISi %>
                                                    <%= SituacaoActual %>
                                                </InformacaoEscolar>
        Return InformacaoEscolar
    End Function
    Public Function Matricula_0M_DecLei357(IDMatricula As Integer, Modalidade As Integer, DataLimiteMomentoZero As String) As XElement

        Dim Data As String = ""

        Dim matricula As New InovarDal.DALENSINOBASICO.MatriculaDecLei357(IDMatricula)
        If matricula.DataMatriculaHasValue Then
            ' The date comes from the enrolment record instead of a service string. It is
            ' turned into text and later parsed back by CDate, which reads day and month in
            ' the current culture's order.
            Data = matricula.DataMatricula.To_ddmmyyyy_ZeroPadded
        End If

        Dim SituacaoActual As XElement = Nothing

        If Data = "" Then
            ' With no enrolment date the moment-zero limit is used, and it must convert with
            ' CDate.
            Data = DataLimiteMomentoZero
        End If
        SituacaoActual = New XElement("SituacaoActual")
        SituacaoActual.Add(New XAttribute("DataAnotacao", InovarServices.UtilXml.FormataData(CDate(Data))))
        SituacaoActual.Add("1")

        Dim InformacoesMISi As XElement = Nothing

        ' The course block depends only on the modality, and the situation is always exported
        ' as 1.
        InformacoesMISi = RegularDecLei357(Modalidade)
        '<InformacaoEscolar>
        Dim InformacaoEscolar As XElement = <InformacaoEscolar>
                                                    <%= InformacoesMISi %>
                                                    <%= SituacaoActual %>
                                                </InformacaoEscolar>
        Return InformacaoEscolar
    End Function
    Public Function Matricula_EFA(MomentoExportacao As Integer, AnoLectivo As Integer, IDMatricula As Integer, IDTurma As Integer, CodigoTurmaMisi As String, CodigoEscola As String, IDAluno As Integer, DataMaxima As String, DataLimiteMomentoZero As String, DataMinimaMomentoExportacao As Date, NEE As Boolean, ListaDisciplinasAlunosEFA As Dictionary(Of Integer, List(Of DTODisciplinaProfessorTurmaMISI)), ASE As Integer) As XElement

    End Function

#End Region

End Class
