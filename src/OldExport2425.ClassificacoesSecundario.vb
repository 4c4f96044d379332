' Builds LINQ to XML fragments with a student's grades and absences per discipline for an export,
' plus a block of social and identification data. Each grade function filters grade DTOs, builds a
' Classificacoes element for every row that passes, and wraps them all in a single AvaliacaoDesc
' element tagged with an evaluation type. The returned list holds that one wrapper, or is empty
' when no row qualified. The two exam functions write exam grades with zero absences.
' ClassificacoesSecundario sums absences for one term, and ClassificacoesSecundario_FN sums them
' across terms up to 3. The functions share no state; every list is built locally per call.
Imports InovarServices
Imports InovarDal
Imports InovarServices.DALDTOs

Partial Public Class OldExport2425

#Region "Avaliação - Provas de equivalência"
#End Region
#Region "Avaliação - Classificações"

    ''' <summary>
    ''' Grades are looked up by enrolment id, so an enrolment missing from the dictionary returns an
    ''' empty list without touching any row.
    ''' </summary>
    Public Function Classificacoes_EX(AlunosPrimeiroCiclo As Boolean, Profissional As Boolean, IdAno As Integer, IDMatricula As Integer, ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores As Boolean) As List(Of XElement)
        Dim NotaEXFD As String
        Dim Mostra_Disciplina As Boolean = True

        Dim ListaTemp As New List(Of XElement)
        Dim ListaXML As New List(Of XElement)

        Dim TipoAvalMISI As String = "EX"

        Dim AnoEscolarServices = New DALIDENT.NomeAnoEscolar(IdAno)

        If ListaClassificacoes.ContainsKey(IDMatricula) Then
            Dim temnota As Boolean = False
            For Each MaiorExame In ListaClassificacoes(IDMatricula)
                Dim CriteriosValidos As Boolean = True
                ' A discipline code that is blank, only whitespace, or "0" disqualifies the row,
                ' because the Disciplina element would carry no usable code.
                If Trim(MaiorExame.CodMISI_Disc) = "" Or MaiorExame.CodMISI_Disc = "0" Then
                    CriteriosValidos = False
                End If
                ' For first-cycle students only rows whose FK_Disciplina is 4, 5 or 168 are kept;
                ' every other discipline is skipped even when its code is valid.
                If AlunosPrimeiroCiclo AndAlso Not New Integer() {4, 5, 168}.Contains(MaiorExame.FK_Disciplina) Then
                    CriteriosValidos = False
                End If

                If CriteriosValidos Then
                    ' temnota goes true as soon as one row passes, so the AvaliacaoDesc wrapper is
                    ' built only when at least one Classificacoes element exists.
                    temnota = True
                    Dim parametroDisc As XElement = Nothing
                    Dim parametroAveramento As XElement = Nothing

                    ' The Parametro attribute is added only when the DTO value is non-blank, so an
                    ' empty attribute is never written.
                    If Trim(MaiorExame.Parametro_Disciplina) <> "" Then
                        parametroDisc = <Disciplina Parametro=<%= MaiorExame.Parametro_Disciplina %>><%= MaiorExame.CodMISI_Disc %></Disciplina>
                    Else
                        parametroDisc = <Disciplina><%= MaiorExame.CodMISI_Disc %></Disciplina>
                    End If

                    NotaEXFD = ""

                    ' Mostra_Disciplina is never changed from True, so this branch runs exactly
                    ' when Profissional is True and leaves the grade empty. Otherwise the
                    ' phase-two exam grade is preferred, and the first exam grade is the fallback.
                    If Profissional = Mostra_Disciplina Then
                        NotaEXFD = ""
                    Else

                        ' "-2", "-1" and empty all mean no grade. A real value is cut to at most
                        ' 32 characters, so "15" stays "15".
                        If {"-2", "-1", ""}.Contains(MaiorExame.NotaExameFaseDois) = False Then
                            NotaEXFD = Mid(MaiorExame.NotaExameFaseDois, 1, 32)
                        End If

                        If NotaEXFD = "" Then
                            ' The first exam grade is consulted only when the phase-two grade
                            ' produced nothing. A phase-two "-1" with a first exam "12" therefore
                            ' yields "12".
                            If {"-2", "-1", ""}.Contains(MaiorExame.Nota_Exame) = False Then
                                NotaEXFD = Mid(MaiorExame.Nota_Exame, 1, 32)
                            End If
                        End If

                    End If

                    ' Any other negative marker, for example "-3", is also cleared here, since the
                    ' lists above only catch "-2" and "-1".
                    If NotaEXFD.StartsWith("-") Then
                        NotaEXFD = ""
                    End If

                    ' A grade of "0" is written as an empty Classificacao. parametroAveramento is
                    ' always Nothing in this function, so no Averbamento element appears. Absence
                    ' counts are fixed at 0 for exams.
                    Dim ClassificacaoXML As XElement = <Classificacoes>
                                                           <%= parametroDisc %>
                                                           <Classificacao><%= Mid(If(NotaEXFD = "0", "", NotaEXFD), 1, 32) %></Classificacao>
                                                           <%= parametroAveramento %>
                                                           <FaltasJustificadas>0</FaltasJustificadas>
                                                           <FaltasInjustificadas>0</FaltasInjustificadas>
                                                       </Classificacoes>


                    ListaTemp.Add(ClassificacaoXML)
                End If
            Next

            If temnota Then
                Dim CapaTodosFilhos As XElement = <AvaliacaoDesc>
                                                      <TipoAval><%= TipoAvalMISI %></TipoAval>
                                                      <%= ListaTemp %>
                                                  </AvaliacaoDesc>

                ListaXML.Add(CapaTodosFilhos)
            End If
        End If


        Return ListaXML
    End Function

    ''' <summary>
    ''' TipoAval P1, P2 and P3 map to terms 1 to 3 for the absence filter. Any other value keeps
    ''' term 0, so only absence records with Periodo_Lectivo 0 are counted. TipoAval itself is
    ''' written unchanged into the wrapper.
    ''' </summary>
    Public Function ClassificacoesSecundario(TipoAval As String, IDTurma As Integer, IDMatricula As Integer, ListaClassificacoes As List(Of DTOClassificacoesMISI), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)
        Dim ListaTemp As New List(Of XElement)
        Dim ListaXML As New List(Of XElement)

        Dim PeriodoAvaliacao As Integer = 0

        Select Case TipoAval
            Case "P1"
                PeriodoAvaliacao = 1
            Case "P2"
                PeriodoAvaliacao = 2
            Case "P3"
                PeriodoAvaliacao = 3
        End Select

        Dim temnota As Boolean = False
        For Each MaiorExame In ListaClassificacoes
            ' A row starts valid only when Mostra_Disciplina is set. The code check below can then
            ' only turn it off.
            Dim CriteriosValidos As Boolean = MaiorExame.Mostra_Disciplina

            If MaiorExame.Mostra_Disciplina Then
                If Trim(MaiorExame.CodMISI_Disc) = "" Or MaiorExame.CodMISI_Disc = "0" Then
                    CriteriosValidos = False
                End If

                If CriteriosValidos Then
                    temnota = True

                    Dim parametroDisc As XElement = Nothing
                    Dim parametroAveramento As XElement = Nothing

                    If Trim(MaiorExame.Parametro_Disciplina) <> "" Then
                        parametroDisc = <Disciplina Parametro=<%= MaiorExame.Parametro_Disciplina %>><%= MaiorExame.CodMISI_Disc %></Disciplina>
                    Else
                        parametroDisc = <Disciplina><%= MaiorExame.CodMISI_Disc %></Disciplina>
                    End If

                    ' An Averbamento element is added only when FK_Alinea is non-zero, with its
                    ' text cut to 255 characters.
                    If MaiorExame.FK_Alinea <> 0 Then
                        parametroAveramento = <Averbamento><%= Mid(MaiorExame.Alinea_Disciplina, 1, 255) %></Averbamento>
                    End If

                    Dim TotalJust As Integer = 0
                    Dim TotalInjust As Integer = 0

                    ' Absences are summed over the enrolment's records that match the class, the
                    ' curricular matrix entry of this grade row, and the chosen term.
                    If ListaFaltas.ContainsKey(IDMatricula) Then
                        For Each _Falta In ListaFaltas(IDMatricula)
                            If _Falta.FK_Turma = IDTurma And _Falta.FK_MatrizCurricular = MaiorExame.FK_MatrizCurricular And _Falta.Periodo_Lectivo = PeriodoAvaliacao Then
                                TotalJust += _Falta.Faltas_Justificadas
                                TotalInjust += _Falta.Faltas_Injustificadas
                            End If
                        Next
                    End If

                    ' A grade of "0" becomes empty. Each absence total is capped at 300, so 340
                    ' justified absences are written as 300.
                    Dim ClassificacaoXML As XElement = <Classificacoes>
                                                           <%= parametroDisc %>
                                                           <Classificacao><%= Mid(If(MaiorExame.Nota_Disciplina = "0", "", MaiorExame.Nota_Disciplina), 1, 32) %></Classificacao>
                                                           <%= parametroAveramento %>
                                                           <FaltasJustificadas><%= IIf(TotalJust > 300, 300, TotalJust) %></FaltasJustificadas>
                                                           <FaltasInjustificadas><%= IIf(TotalInjust > 300, 300, TotalInjust) %></FaltasInjustificadas>
                                                       </Classificacoes>


                    ListaTemp.Add(ClassificacaoXML)

                End If
            End If
        Next

        If temnota Then
            Dim CapaTodosFilhos As XElement = <AvaliacaoDesc>
                                                  <TipoAval><%= TipoAval %></TipoAval>
                                                  <%= ListaTemp %>
                                              </AvaliacaoDesc>

            ListaXML.Add(CapaTodosFilhos)
        End If

        Return ListaXML
    End Function

    ''' <summary>
    ''' Works like ClassificacoesSecundario, but it emits the final grade under type FN, filters
    ''' grade rows only by discipline code, and sums absences over several terms.
    ''' </summary>
    Public Function ClassificacoesSecundario_FN(IDTurma As Integer, IDMatricula As Integer, IDAluno As Integer, ListaClassificacoes As List(Of DTOClassificacoesMISI), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)
        Dim ListaTemp As New List(Of XElement)
        Dim ListaXML As New List(Of XElement)

        Dim TipoAvalMISI As String = "FN"
        Dim MISIService = New EnsinoSecundario.MISIService()

        Dim temnota As Boolean = False

        For Each MaiorExame In ListaClassificacoes
            Dim CriteriosValidos As Boolean = True
            If Trim(MaiorExame.CodMISI_Disc) = "" Or MaiorExame.CodMISI_Disc = "0" Then
                CriteriosValidos = False
            End If
            If CriteriosValidos Then
                temnota = True
                Dim parametroDisc As XElement = Nothing
                Dim parametroAveramento As XElement = Nothing

                If Trim(MaiorExame.Parametro_Disciplina) <> "" Then
                    parametroDisc = <Disciplina Parametro=<%= MaiorExame.Parametro_Disciplina %>><%= MaiorExame.CodMISI_Disc %></Disciplina>
                Else
                    parametroDisc = <Disciplina><%= MaiorExame.CodMISI_Disc %></Disciplina>
                End If

                ' The final discipline grade is used as-is, apart from the "0" and 32-character
                ' handling in the XML below. No Averbamento is produced here.
                Dim NotaFinal = MaiorExame.NotaFinal_Disciplina

                Dim TotalJust As Integer = 0
                Dim TotalInjust As Integer = 0


                If ListaFaltas.ContainsKey(IDMatricula) Then
                    For Each _Falta In ListaFaltas(IDMatricula)
                        ' Every term number up to 3 is included, so terms 1, 2 and 3 with 4, 2 and
                        ' 1 justified absences give 7. Records with term 0 or below would also be
                        ' counted.
                        If _Falta.FK_Turma = IDTurma And _Falta.FK_MatrizCurricular = MaiorExame.FK_MatrizCurricular And _Falta.Periodo_Lectivo <= 3 Then
                            TotalJust += _Falta.Faltas_Justificadas
                            TotalInjust += _Falta.Faltas_Injustificadas
                        End If
                    Next
                End If

                ' The totals are capped at 300 the same way as the per-term export.
                Dim ClassificacaoXML As XElement = <Classificacoes>
                                                       <%= parametroDisc %>
                                                       <Classificacao><%= Mid(If(NotaFinal = "0", "", NotaFinal), 1, 32) %></Classificacao>
                                                       <%= parametroAveramento %>
                                                       <FaltasJustificadas><%= IIf(TotalJust > 300, 300, TotalJust) %></FaltasJustificadas>
                                                       <FaltasInjustificadas><%= IIf(TotalInjust > 300, 300, TotalInjust) %></FaltasInjustificadas>
                                                   </Classificacoes>


                ListaTemp.Add(ClassificacaoXML)
            End If
        Next

        If temnota Then
            Dim CapaTodosFilhos As XElement = <AvaliacaoDesc>
                                                  <TipoAval><%= TipoAvalMISI %></TipoAval>
                                                  <%= ListaTemp %>
                                              </AvaliacaoDesc>

            ListaXML.Add(CapaTodosFilhos)
        End If

        Return ListaXML
    End Function

    ''' <summary>
    ''' Exam grades for the secondary level. Rows are not filtered by enrolment, class or absences,
    ''' and every valid row gets zero absences.
    ''' </summary>
    Public Function ClassificacoesSecundario_EX(IDTurma As Integer, ListaClassificacoes As List(Of DTOClassificacoesMISI), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)
        Dim ListaTemp As New List(Of XElement)
        Dim ListaXML As New List(Of XElement)

        Dim TipoAvalMISI As String = "EX"
        Dim MISIService = New EnsinoSecundario.MISIService()

        Dim temnota As Boolean = False

        For Each MaiorExame In ListaClassificacoes
            Dim CriteriosValidos As Boolean = True
            If Trim(MaiorExame.CodMISI_Disc) = "" Or MaiorExame.CodMISI_Disc = "0" Then
                CriteriosValidos = False
            End If
            If CriteriosValidos Then
                Dim NotaEXFD = ""
                ' Unlike Classificacoes_EX, "0" is treated as no grade here and only the first
                ' exam grade is read. Negative values other than "-1" and "-2" are not cleared.
                If {"-2", "-1", "", "0"}.Contains(MaiorExame.Nota_Exame) = False Then
                    NotaEXFD = Mid(MaiorExame.Nota_Exame, 1, 32)
                End If

                temnota = True
                Dim parametroDisc As XElement = Nothing
                Dim parametroAveramento As XElement = Nothing

                If Trim(MaiorExame.Parametro_Disciplina) <> "" Then
                    parametroDisc = <Disciplina Parametro=<%= MaiorExame.Parametro_Disciplina %>><%= MaiorExame.CodMISI_Disc %></Disciplina>
                Else
                    parametroDisc = <Disciplina><%= MaiorExame.CodMISI_Disc %></Disciplina>
                End If

                Dim ClassificacaoXML As XElement = <Classificacoes>
                                                       <%= parametroDisc %>
                                                       <Classificacao><%= If(NotaEXFD = "0", "", NotaEXFD) %></Classificacao>
                                                       <%= parametroAveramento %>
                                                       <FaltasJustificadas>0</FaltasJustificadas>
                                                       <FaltasInjustificadas>0</FaltasInjustificadas>
                                                   </Classificacoes>


                ListaTemp.Add(ClassificacaoXML)
            End If
        Next

        If temnota Then
            Dim CapaTodosFilhos As XElement = <AvaliacaoDesc>
                                                  <TipoAval><%= TipoAvalMISI %></TipoAval>
                                                  <%= ListaTemp %>
                                              </AvaliacaoDesc>
            ListaXML.Add(CapaTodosFilhos)
        End If

        Return ListaXML
    End Function

#End Region

    ''' <summary>
    ''' Assigns the result through the function name. Optional children are built as Nothing and
    ''' only become elements when their condition holds, because an embedded Nothing adds nothing to
    ''' an XML literal.
    ''' </summary>
    Public Function OutraInformacao(
                SubsidioEntidade As Integer,
                SubsidioNumero As String,
                EscalaoEIniciativas As Integer,
                EscalaoAbono As Integer,
                TemComputador As Boolean,
                TemInternet As Boolean,
                nif As Integer,
                sns As String,
                numUnicoMISI As String) As XElement

        OutraInformacao = Nothing

        '    <NISS> - NISS, referente a Segurança Social, caso o aluno tenha o respetivo número.
        '    <NCGA> - NCGA, referente a Subsistema de Saúde, caso o aluno tenha o respetivo número de beneficiário.
        '    <EscalaoAbonoFamilia> - No caso de o aluno estar enquadrado em algum escalão relativamente à Ação Social Escolar. Os valores possíveis são 1, 2, 3 e 4.
        '    <Computador> - Informa se o aluno tem computador em casa ou não.
        '    <Internet> - Informa se o aluno tem acesso a Internet em casa ou não.

        Dim NISS As XElement = Nothing
        Dim NCGA As XElement = Nothing
        Dim TotalEscalaoEIniciativas As XElement = Nothing
        Dim EscalaoASE As XElement = Nothing
        Dim NIFAluno As XElement = Nothing
        Dim NumUnicoAlunoXML As XElement = Nothing


        ' Entity code 2 yields a NISS element and 3 yields an NCGA element. Both pass the number
        ' through UtilXml.ColocaZerosAEsquerda with length 11, and any other code produces
        ' neither.
        Select Case SubsidioEntidade
            Case 2
                NISS = <NISS><%= UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>
            Case 3
                NCGA = <NCGA><%= UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>
        End Select

        ' Tabs are removed anywhere in the value and spaces trimmed at both ends. The element is
        ' omitted when the value is Nothing or empty.
        If Not String.IsNullOrEmpty(numUnicoMISI) Then
            'limpar espaços e tabulações
            NumUnicoAlunoXML = <NumUnicoAluno><%= Trim(RTrim(LTrim(Replace(numUnicoMISI, vbTab, "")))) %></NumUnicoAluno>
        End If

        ' 0 means no family-allowance bracket, so the element is left out rather than written as
        ' 0.
        If EscalaoAbono <> 0 Then
            EscalaoASE = <EscalaoAbonoFamilia><%= EscalaoAbono %></EscalaoAbonoFamilia>
        End If

        ' Only nine-digit values pass. 123456789 is written, while 12345678 or a negative number
        ' leaves NIF out.
        If nif > 99999999 AndAlso nif <= 999999999 Then
            NIFAluno = <NIF><%= nif %></NIF>
        End If

        ' Computador, Internet and numSNS are always present, with numSNS written even when sns is
        ' empty. The optional elements keep the fixed order shown.
        OutraInformacao = <OutraInformacao>
                              <Computador><%= UtilXml.ConvertBooleanParaTexto(TemComputador) %></Computador>
                              <Internet><%= UtilXml.ConvertBooleanParaTexto(TemInternet) %></Internet>
                              <%= NISS %>
                              <%= NCGA %>
                              <%= TotalEscalaoEIniciativas %>
                              <%= EscalaoASE %>
                              <%= NIFAluno %>
                              <numSNS><%= sns %></numSNS>
                              <%= NumUnicoAlunoXML %>
                          </OutraInformacao>


    End Function

End Class
