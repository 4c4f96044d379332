' Builds the XML fragments that export one enrolment's per-discipline grades and absences.
' InscricaoTurmaDecLei357 asks the enrolment service for its disciplines and wraps their grade
' blocks in a main Turma element. Classificacoes builds one period block (P1, P2 or P3), and
' Classificacoes_FN builds the final FN block. Both read dictionaries keyed by enrolment id that
' the caller has already loaded. All three build the same Classificacoes node: a Disciplina code
' with an optional Parametro attribute, a grade cut to 32 characters with "0" written as empty,
' and two absence counts.
Imports InovarServices.EnsinoBasico
Imports InovarServices.DALDTOs
Imports InovarDal.DALENSINOBASICO
Imports InovarRecorrenteDAL.DALRECORRENTE

Partial Public Class OldExport2425


    ''' <summary>
    ''' Always returns a list with exactly one Turma element. If the service yields no disciplines,
    ''' its Avaliacao element is left empty.
    ''' </summary>
    Public Function InscricaoTurmaDecLei357(ByVal IDMatricula As Integer, ByVal DataMaxima As Date, ByVal TipoAval As String,
                                           ByVal CodigoTurmaMisi As String) As List(Of XElement)
        Dim SRV_Matriculas = New MatriculasNovoLayoutService()
        Dim ListaXML As New List(Of XElement)
        ' Holds each discipline with its real grade. It feeds the TipoAval block and, for P3, the
        ' FN block too.
        Dim ListaClassificacoesDisc3 As New List(Of XElement)
        ' Holds the same disciplines with an empty grade, for the EX block added only for P3.
        Dim ListaClassificacoesDisc4 As New List(Of XElement)
        Dim SeRepetido As New List(Of Integer)

        Dim DadosValidos As Boolean = False

        Dim listaClass As List(Of XElement)
        Dim XmlClassDisc4, XmlClassDisc3, XmlClassDisc5 As XElement

        For Each Disciplina In SRV_Matriculas.DaListaDisciplinasMatriculaDecLei357(IDMatricula)
            ' Set on every pass, so after the loop it just means at least one discipline was
            ' returned.
            DadosValidos = True
            Dim NodeCodigoDisciplina As XElement = Nothing
            ' Parametro is written only when it is non-blank after trimming, so a value of spaces
            ' gives a bare Disciplina node.
            If Trim(Disciplina.Parametro_MISI) <> "" Then
                NodeCodigoDisciplina = <Disciplina Parametro=<%= Disciplina.Parametro_MISI %>><%= Disciplina.Codigo_MISI %></Disciplina>
            Else
                NodeCodigoDisciplina = <Disciplina><%= Disciplina.Codigo_MISI %></Disciplina>
            End If

            'Calcular Nota da Disciplina:

            ListaClassificacoesDisc3.Add(<Classificacoes>
                                             <%= NodeCodigoDisciplina %>
                                             <Classificacao><%= Mid(If(Disciplina.Nota_Avaliacao = "0", "", Disciplina.Nota_Avaliacao), 1, 32) %></Classificacao>
                                             <FaltasJustificadas>0</FaltasJustificadas>
                                             <FaltasInjustificadas>0</FaltasInjustificadas>
                                         </Classificacoes>)
            ' The same NodeCodigoDisciplina is placed in both lists. This works because LINQ to
            ' XML copies an element that already has a parent when it is added to a second one.
            ListaClassificacoesDisc4.Add(<Classificacoes>
                                             <%= NodeCodigoDisciplina %>
                                             <Classificacao></Classificacao>
                                             <FaltasJustificadas>0</FaltasJustificadas>
                                             <FaltasInjustificadas>0</FaltasInjustificadas>
                                         </Classificacoes>)
        Next


        listaClass = New List(Of XElement)
        XmlClassDisc3 = Nothing
        XmlClassDisc4 = Nothing
        XmlClassDisc5 = Nothing
        ' With no disciplines, listaClass stays empty and only the Turma shell is produced.
        If DadosValidos Then
            XmlClassDisc3 = <AvaliacaoDesc>
                                <TipoAval><%= TipoAval %></TipoAval>
                                <%= ListaClassificacoesDisc3 %>
                            </AvaliacaoDesc>
            listaClass.Add(XmlClassDisc3)

            ' For P3 three blocks are emitted in order: P3 with grades, EX with empty grades, then
            ' FN repeating the P3 grades. Any other TipoAval gives just the first block.
            If TipoAval = "P3" Then
                XmlClassDisc4 = <AvaliacaoDesc>
                                    <TipoAval>EX</TipoAval>
                                    <%= ListaClassificacoesDisc4 %>
                                </AvaliacaoDesc>
                listaClass.Add(XmlClassDisc4)

                XmlClassDisc5 = <AvaliacaoDesc>
                                    <TipoAval>FN</TipoAval>
                                    <%= ListaClassificacoesDisc3 %>
                                </AvaliacaoDesc>
                listaClass.Add(XmlClassDisc5)
            End If

        End If

        ' Turma_ID is cut to its first 32 characters. For example, a 40-character code keeps
        ' characters 1 to 32.
        Dim XMLInscricaoTurma = <Turma Principal="true">
                                    <Turma_ID><%= Mid(CodigoTurmaMisi, 1, 32) %></Turma_ID>
                                    <Avaliacao>
                                        <%= listaClass %>
                                    </Avaliacao>
                                </Turma>
        ListaXML.Add(XMLInscricaoTurma)
        Return ListaXML
    End Function

    '3- Mini grupo 2 - Classificacoes anuais - P1, P2, P3. Sobre disciplinas e faltas. 
    Public Function Classificacoes(ByVal AlunosPrimeiroCiclo As Boolean, ByVal TipoAval As String, ByVal IDMatricula As Integer, ByVal ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)
        Dim ListaClassDisciplinas As New List(Of XElement)
        Dim ListaXMLClassificacoes As New List(Of XElement)
        Dim PeriodoLectivoPedagogico As Integer = 0

        ' Turns the period code into the number matched against absence records. Any other value
        ' leaves 0, so only absence records with period 0 would be summed.
        Select Case TipoAval
            Case "P1"
                PeriodoLectivoPedagogico = 1
            Case "P2"
                PeriodoLectivoPedagogico = 2
            Case "P3"
                PeriodoLectivoPedagogico = 3
        End Select

        ' Without classifications for this enrolment, or with a blank TipoAval, the result is an
        ' empty list.
        If ListaClassificacoes.ContainsKey(IDMatricula) And Trim(TipoAval) <> "" Then
            Dim XMLDesc As XElement = Nothing
            Dim EmiteDesc As Boolean = False
            For Each Classificao In ListaClassificacoes(IDMatricula)
                ' Disciplines with no MISI code, or with code "0", are skipped entirely.
                If Trim(Classificao.CodMISI_Disc) = "" Or Classificao.CodMISI_Disc = "0" Then
                    Continue For
                End If
                ' For first-cycle students only disciplines whose FK_Disciplina is 4, 5 or 168 are
                ' exported; every other one is skipped.
                If AlunosPrimeiroCiclo Then
                    If Not (New Integer() {4, 5, 168}).Contains(Classificao.FK_Disciplina) Then
                        Continue For
                    End If
                End If
                ' Marks that at least one discipline passed the filters, so the AvaliacaoDesc
                ' block is worth emitting.
                EmiteDesc = True

                Dim NodeCodigoDisciplina As XElement = Nothing
                Dim Averbamento As XElement = Nothing
                If Trim(Classificao.Parametro_Disciplina) <> "" Then
                    NodeCodigoDisciplina = <Disciplina Parametro=<%= Classificao.Parametro_Disciplina %>><%= Classificao.CodMISI_Disc %></Disciplina>
                Else
                    NodeCodigoDisciplina = <Disciplina><%= Classificao.CodMISI_Disc %></Disciplina>
                End If
                ' Averbamento stays Nothing when FK_Alinea is 0. Embedding Nothing adds no node,
                ' so the element simply does not appear.
                If Classificao.FK_Alinea <> 0 Then
                    Averbamento = <Averbamento><%= Mid(Classificao.Alinea_Disciplina, 1, 255) %></Averbamento>
                End If

                'Buscar Faltas - Importa-se do MISI
                Dim TotalFaltasJustificadas As Integer = 0
                Dim TotalFaltasInjustificadas As Integer = 0
                ' First-cycle students always export 0 for both absence counts.
                If Not AlunosPrimeiroCiclo Then
                    If ListaFaltas.ContainsKey(IDMatricula) Then
                        For Each Falta In ListaFaltas(IDMatricula)
                            ' Adds up every record for the same curricular matrix entry in the
                            ' chosen period. For example, two period-2 records with 3 and 4
                            ' justified absences give 7.
                            If Falta.FK_MatrizCurricular = Classificao.FK_MatrizCurricular AndAlso Falta.Periodo_Lectivo = PeriodoLectivoPedagogico Then
                                TotalFaltasJustificadas += Falta.Faltas_Justificadas
                                TotalFaltasInjustificadas += Falta.Faltas_Injustificadas
                            End If
                        Next
                    End If
                End If
                ' A grade beginning with "-" is exported as empty rather than as a negative value.
                If Classificao.Nota_Disciplina IsNot Nothing AndAlso Classificao.Nota_Disciplina.StartsWith("-") Then
                    Classificao.Nota_Disciplina = ""
                End If

                ' Absence counts are capped at 300: a total of 412 is written as 300, while 120 is
                ' written unchanged.
                ListaClassDisciplinas.Add(<Classificacoes>
                                              <%= NodeCodigoDisciplina %>
                                              <Classificacao><%= Mid(If(Classificao.Nota_Disciplina = "0", "", Classificao.Nota_Disciplina), 1, 32) %></Classificacao>
                                              <%= Averbamento %>
                                              <FaltasJustificadas><%= IIf(TotalFaltasJustificadas > 300, 300, TotalFaltasJustificadas) %></FaltasJustificadas>
                                              <FaltasInjustificadas><%= IIf(TotalFaltasInjustificadas > 300, 300, TotalFaltasInjustificadas) %></FaltasInjustificadas>
                                          </Classificacoes>)
            Next
            ' If every discipline was skipped, no AvaliacaoDesc is added and the returned list
            ' stays empty.
            If EmiteDesc And Trim(TipoAval) <> "" Then
                XMLDesc = <AvaliacaoDesc>
                              <TipoAval><%= TipoAval %></TipoAval>
                              <%= ListaClassDisciplinas %>
                          </AvaliacaoDesc>
                ListaXMLClassificacoes.Add(XMLDesc)
            End If
        End If

        Return ListaXMLClassificacoes
    End Function
    ''' <summary>
    ''' Mirrors Classificacoes but always uses TipoAval "FN". It chooses where each grade comes from
    ''' based on Profissional and IdAno, and sums absences over the whole year.
    ''' </summary>
    Public Function Classificacoes_FN(ByVal AlunosPrimeiroCiclo As Boolean, ByVal Profissional As Boolean, ByVal IdAno As Integer, ByVal IDMatricula As Integer, ByVal ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores As Boolean) As List(Of XElement)
        Dim ListaClassDisciplinas As New List(Of XElement)
        Dim ListaXMLClassificacoes As New List(Of XElement)
        Dim TipoAval As String = "FN"

        ' Year, enrolment and class objects are built from their ids only to supply the level,
        ' school year and enrolment key used by the final-score calculation.
        Dim ano = New InovarDal.DALIDENT.NomeAnoEscolar(IdAno)
        Dim matricula = New InovarDal.DALENSINOBASICO.Matricula(IDMatricula)
        Dim turma = New InovarDal.DALENSINOBASICO.Turma(matricula.Fk_Turma)

        Dim exameService As New ExamesService()

        If ListaClassificacoes.ContainsKey(IDMatricula) Then
            Dim XMLDesc As XElement = Nothing
            Dim EmiteDesc As Boolean = False
            For Each Classificao In ListaClassificacoes(IDMatricula)
                If Trim(Classificao.CodMISI_Disc) = "" Or Classificao.CodMISI_Disc = "0" Then
                    Continue For
                End If
                If AlunosPrimeiroCiclo Then
                    If Not (New Integer() {4, 5, 168}).Contains(Classificao.FK_Disciplina) Then
                        Continue For
                    End If
                End If
                EmiteDesc = True

                Dim NodeCodigoDisciplina As XElement = Nothing
                Dim Averbamento As XElement = Nothing
                If Trim(Classificao.Parametro_Disciplina) <> "" Then
                    NodeCodigoDisciplina = <Disciplina Parametro=<%= Classificao.Parametro_Disciplina %>><%= Classificao.CodMISI_Disc %></Disciplina>
                Else
                    NodeCodigoDisciplina = <Disciplina><%= Classificao.CodMISI_Disc %></Disciplina>
                End If

                ' Starts from the discipline grade, turning a null grade into an empty string so
                ' the later StartsWith and comparisons have a value to work on.
                Dim detalheNota As String = If(Classificao.Nota_Disciplina Is Nothing, "", Classificao.Nota_Disciplina)
                ' Select Case True takes the first case that holds. Profissional wins over any
                ' year and uses the exam grade. Year 13 uses the exam service score only for
                ' disciplines 4, 5 and 168. Year 8 uses it for every discipline. Every other case
                ' keeps the discipline grade.
                Select Case True
                    Case Profissional = True
                        detalheNota = If(Classificao.Nota_Exame Is Nothing, "", Classificao.Nota_Exame)
                    Case IdAno = 13
                        If (New Integer() {4, 5, 168}).Contains(Classificao.FK_Disciplina) Then
                            ' The computed final score is read as a string, with an empty string
                            ' passed as the default value.
                            detalheNota = New Global.InovarServices.GLOBAL_.UtilService().TryGetValue(Of String)(exameService.GetFinalScoreByMatricula(Classificao.Nota_Exame, Classificao.NotaExameFaseDois, acores, ano.Fk_NivelEnsino, Classificao.Externo, turma.AnoLectivo, matricula.Pk_Matricula, Classificao.FK_Disciplina, Classificao.PK_GrupoOpcaoDisciplinar), "")
                        End If
                    Case IdAno = 8
                        detalheNota = New Global.InovarServices.GLOBAL_.UtilService().TryGetValue(Of String)(exameService.GetFinalScoreByMatricula(Classificao.Nota_Exame, Classificao.NotaExameFaseDois, acores, ano.Fk_NivelEnsino, Classificao.Externo, turma.AnoLectivo, matricula.Pk_Matricula, Classificao.FK_Disciplina, Classificao.PK_GrupoOpcaoDisciplinar), "")
                    Case Else
                End Select

                'Buscar Faltas - Importa-se do MISI
                Dim TotalFaltasJustificadas As Integer = 0
                Dim TotalFaltasInjustificadas As Integer = 0
                If Not AlunosPrimeiroCiclo Then
                    If ListaFaltas.ContainsKey(IDMatricula) Then
                        For Each Falta In ListaFaltas(IDMatricula)
                            ' Sums every period up to 3, so the final block reports the whole
                            ' year's absences for the discipline rather than a single period's.
                            If Falta.FK_MatrizCurricular = Classificao.FK_MatrizCurricular And Falta.Periodo_Lectivo <= 3 Then
                                TotalFaltasJustificadas += Falta.Faltas_Justificadas
                                TotalFaltasInjustificadas += Falta.Faltas_Injustificadas
                            End If
                        Next
                    End If
                End If

                ' As in Classificacoes, a negative result is exported as empty. Here only the
                ' local copy changes, not the DTO.
                If detalheNota.StartsWith("-") Then
                    detalheNota = ""
                End If

                ListaClassDisciplinas.Add(<Classificacoes>
                                              <%= NodeCodigoDisciplina %>
                                              <Classificacao><%= Mid(If(detalheNota = "0", "", detalheNota), 1, 32) %></Classificacao>
                                              <%= Averbamento %>
                                              <FaltasJustificadas><%= IIf(TotalFaltasJustificadas > 300, 300, TotalFaltasJustificadas) %></FaltasJustificadas>
                                              <FaltasInjustificadas><%= IIf(TotalFaltasInjustificadas > 300, 300, TotalFaltasInjustificadas) %></FaltasInjustificadas>
                                          </Classificacoes>)
            Next
            ' Emitted only when at least one discipline survived the filters; otherwise the
            ' function returns an empty list.
            If EmiteDesc Then
                XMLDesc = <AvaliacaoDesc>
                              <TipoAval><%= TipoAval %></TipoAval>
                              <%= ListaClassDisciplinas %>
                          </AvaliacaoDesc>
                ListaXMLClassificacoes.Add(XMLDesc)
            End If
        End If

        Return ListaXMLClassificacoes
    End Function

End Class
