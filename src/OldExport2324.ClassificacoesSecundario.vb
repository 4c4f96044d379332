' Builds the XML fragments for one student's export: per-discipline grade blocks for exam (EX),
' term (P1–P3) and final (FN) evaluations, plus an OutraInformacao block. Each Classificacoes
' function walks DTOClassificacoesMISI items and skips any whose CodMISI_Disc is blank or "0". For
' each remaining item it emits a Classificacoes element with the discipline, a grade cut to 32
' characters and absence counts. All of these are wrapped in one AvaliacaoDesc tagged with the
' evaluation type. The returned list holds that single element, or is empty when nothing
' qualified, so callers can append it as is.
Imports InovarDal
Imports InovarServices
Imports InovarServices.DALDTOs
Imports InovarServices.EnsinoSecundario

Partial Public Class OldExport2324

#Region "Classificações"

    ''' <summary>
    ''' Builds the EX block for one matricula from a dictionary keyed by matricula id. The list
    ''' comes back empty when that key is missing or no item passes the filters. Absences are
    ''' written as 0 rather than taken from ListaFaltas.
    ''' </summary>
    Public Function Classificacoes_EX(AlunosPrimeiroCiclo As Boolean, Profissional As Boolean, IdAno As Integer, IDMatricula As Integer _
                            , ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)) _
                            , ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI)), acores As Boolean) As List(Of XElement)

        ' This stays True, so the test further down holds exactly when Profissional is True, and
        ' in that case every grade is left empty.
        Dim naoProfissional = True
        Dim ListaRetorno As New List(Of XElement)
        Dim ListaRetornoAvaliacao As New List(Of XElement)

        Dim TipoAval As String = "EX"
        Dim NomeAno = New DALIDENT.NomeAnoEscolar(IdAno)

        If ListaClassificacoes.ContainsKey(IDMatricula) Then

            Dim TemClassificacoesDisciplinas = False

            For Each Item As DTOClassificacoesMISI In ListaClassificacoes(IDMatricula)

                ' Items with a blank or "0" discipline code produce no element and do not count
                ' towards TemClassificacoesDisciplinas.
                If Not (Trim(Item.CodMISI_Disc) = "" Or Item.CodMISI_Disc = "0") Then


                    ' For first-cycle students only FK_Disciplina 4, 5 and 168 get through; every
                    ' other discipline is skipped before the flag is set.
                    If AlunosPrimeiroCiclo AndAlso Not {4, 5, 168}.Contains(Item.FK_Disciplina) Then Continue For


                    ' The flag is set only after both filters, so a student whose items are all
                    ' filtered out gets an empty list instead of an AvaliacaoDesc with no
                    ' children.
                    TemClassificacoesDisciplinas = True

                    Dim DISCIPLINA As XElement = Nothing
                    Dim AVERBAMENTO As XElement = Nothing

                    ' The Parametro attribute is added only when Parametro_Disciplina is not
                    ' blank.
                    If Not Trim(Item.Parametro_Disciplina) = "" Then
                        DISCIPLINA = <Disciplina Parametro=<%= Item.Parametro_Disciplina %>><%= Item.CodMISI_Disc %></Disciplina>
                    Else
                        DISCIPLINA = <Disciplina><%= Item.CodMISI_Disc %></Disciplina>
                    End If

                    Dim NOTA As String = ""

                    If naoProfissional = Profissional Then

                        NOTA = ""

                    Else

                        ' The phase-two grade takes precedence, and the "-2", "-1" and empty
                        ' values are skipped. For example, NotaExameFaseDois "-1" and Nota_Exame
                        ' "15" yield NOTA "15".
                        If Not {"-2", "-1", ""}.Contains(Item.NotaExameFaseDois) Then
                            NOTA = Mid(Item.NotaExameFaseDois, 1, 32)
                        End If

                        If NOTA = "" Then
                            If Not {"-2", "-1", ""}.Contains(Item.Nota_Exame) Then
                                NOTA = Mid(Item.Nota_Exame, 1, 32)
                            End If
                        End If


                    End If
                    ' Any other value starting with a minus sign, such as "-3", is also blanked,
                    ' whichever field it came from.
                    If NOTA.StartsWith("-") Then NOTA = ""

                    ' A grade of "0" is written as an empty Classificacao. AVERBAMENTO is Nothing
                    ' here, and embedding Nothing adds no child element.
                    Dim CLASSIFICACOES As XElement = <Classificacoes>
                                                         <%= DISCIPLINA %>
                                                         <Classificacao><%= Mid(If(NOTA = "0", "", NOTA), 1, 32) %></Classificacao>
                                                         <%= AVERBAMENTO %>
                                                         <FaltasJustificadas>0</FaltasJustificadas>
                                                         <FaltasInjustificadas>0</FaltasInjustificadas>
                                                     </Classificacoes>

                    ListaRetorno.Add(CLASSIFICACOES)

                End If


            Next

            If TemClassificacoesDisciplinas Then

                ListaRetornoAvaliacao.Add(<AvaliacaoDesc><TipoAval><%= TipoAval %></TipoAval>
                                       <%= ListaRetorno %>
                                   </AvaliacaoDesc>)

                Return ListaRetornoAvaliacao

            End If

        End If

        Return ListaRetornoAvaliacao

    End Function

    ''' <summary>
    ''' Builds a term block for a student's already-selected items, with absences taken from
    ''' ListaFaltas for the given turma.
    ''' </summary>
    Public Function ClassificacoesSecundario(TipoAval As String, IDTurma As Integer, IDMatricula As Integer, ListaClassificacoes As List(Of DTOClassificacoesMISI), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)

        Dim Lista As New List(Of XElement)
        Dim ListaRetorno As New List(Of XElement)

        Dim Periodo As Integer = 0
        ' P1, P2 and P3 map to terms 1 to 3. Any other TipoAval leaves Periodo at 0, so only
        ' absence records with Periodo_Lectivo 0 would match.
        Select Case TipoAval
            Case "P1"
                Periodo = 1
            Case "P2"
                Periodo = 2
            Case "P3"
                Periodo = 3
        End Select


        Dim TemClassificacoesDisciplinas As Boolean = False
        For Each Item As DTOClassificacoesMISI In ListaClassificacoes
            ' Items marked not to be shown are dropped before the discipline-code check, so they
            ' never set the flag.
            If Not Item.Mostra_Disciplina Then Continue For
            If Not (Trim(Item.CodMISI_Disc) = "" Or Item.CodMISI_Disc = "0") Then
                TemClassificacoesDisciplinas = True

                Dim DISCIPLINA As XElement = Nothing
                Dim AVERBAMENTO As XElement = Nothing

                If Not Trim(Item.Parametro_Disciplina) = "" Then
                    DISCIPLINA = <Disciplina Parametro=<%= Item.Parametro_Disciplina %>><%= Item.CodMISI_Disc %></Disciplina>
                Else
                    DISCIPLINA = <Disciplina><%= Item.CodMISI_Disc %></Disciplina>
                End If

                ' Averbamento is emitted only when an alinea is linked, and its text is cut to 255
                ' characters.
                If Item.FK_Alinea <> 0 Then
                    AVERBAMENTO = <Averbamento><%= Mid(Item.Alinea_Disciplina, 1, 255) %></Averbamento>
                End If

                Dim ClassificacoesJustificadas As Integer = 0
                Dim ClassificacoesInjustificadas As Integer = 0


                ' Absences are summed over every record for this matricula that shares the turma,
                ' the item's FK_MatrizCurricular and the term. For example, records with 2 and 3
                ' justified absences give 5.
                If ListaFaltas.ContainsKey(IDMatricula) Then
                    For Each ItemFalta As DTOFaltasMISI In ListaFaltas(IDMatricula)
                        If ItemFalta.FK_Turma = IDTurma And ItemFalta.FK_MatrizCurricular = Item.FK_MatrizCurricular And ItemFalta.Periodo_Lectivo = Periodo Then
                            ClassificacoesJustificadas += ItemFalta.Faltas_Justificadas
                            ClassificacoesInjustificadas += ItemFalta.Faltas_Injustificadas
                        End If
                    Next
                End If

                ' Nota_Disciplina "0" becomes empty. Either absence count above 300 is written as
                ' 300, so 312 is written as 300.
                Dim CLASSIFICACOES As XElement = <Classificacoes>
                                                     <%= DISCIPLINA %>
                                                     <Classificacao><%= Mid(If(Item.Nota_Disciplina = "0", "", Item.Nota_Disciplina), 1, 32) %></Classificacao>

                                                     <%= AVERBAMENTO %>
                                                     <FaltasJustificadas>
                                                         <%= IIf(ClassificacoesJustificadas > 300, 300, ClassificacoesJustificadas) %>
                                                     </FaltasJustificadas>
                                                     <FaltasInjustificadas>
                                                         <%= IIf(ClassificacoesInjustificadas > 300, 300, ClassificacoesInjustificadas) %>
                                                     </FaltasInjustificadas>
                                                 </Classificacoes>

                Lista.Add(CLASSIFICACOES)

            End If

        Next

        If TemClassificacoesDisciplinas Then

            ListaRetorno.Add(<AvaliacaoDesc><TipoAval><%= TipoAval %></TipoAval>
                                   <%= Lista %>
                               </AvaliacaoDesc>)

        End If

        Return ListaRetorno


    End Function

    ''' <summary>
    ''' Builds the FN block from NotaFinal_Disciplina. Unlike the term version, it applies no
    ''' Mostra_Disciplina filter and emits no Averbamento.
    ''' </summary>
    Public Function ClassificacoesSecundario_FN(IDTurma As Integer, IDMatricula As Integer, IDAluno As Integer, ListaClassificacoes As List(Of DTOClassificacoesMISI), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)

        Dim Lista As New List(Of XElement)
        Dim ListaRetorno As New List(Of XElement)
        Dim TipoAval As String = "FN"
        Dim MISIServices As New MISIService

        Dim TemClassificacoesDisciplinas As Boolean = False
        For Each Item As DTOClassificacoesMISI In ListaClassificacoes
            If Not (Trim(Item.CodMISI_Disc) = "" Or Item.CodMISI_Disc = "0") Then
                TemClassificacoesDisciplinas = True


                Dim DISCIPLINA As XElement = Nothing
                Dim AVERBAMENTO As XElement = Nothing


                If Not Trim(Item.Parametro_Disciplina) = "" Then
                    DISCIPLINA = <Disciplina Parametro=<%= Item.Parametro_Disciplina %>><%= Item.CodMISI_Disc %></Disciplina>
                Else
                    DISCIPLINA = <Disciplina><%= Item.CodMISI_Disc %></Disciplina>
                End If


                ' The final grade is used as stored; only "0" is blanked and the length is cut to
                ' 32 characters when the element is built.
                Dim NOTA As String = Item.NotaFinal_Disciplina


                Dim ClassificacoesJustificadas As Integer = 0
                Dim ClassificacoesInjustificadas As Integer = 0


                If ListaFaltas.ContainsKey(IDMatricula) Then
                    For Each ItemFalta As DTOFaltasMISI In ListaFaltas(IDMatricula)
                        ' The Periodo_Lectivo <= 3 test sums absences across the whole year. For
                        ' example, 4, 6 and 1 in terms 1 to 3 give 11, which the 300 cap then
                        ' leaves as is.
                        If ItemFalta.FK_Turma = IDTurma And ItemFalta.FK_MatrizCurricular = Item.FK_MatrizCurricular And ItemFalta.Periodo_Lectivo <= 3 Then
                            ClassificacoesJustificadas += ItemFalta.Faltas_Justificadas
                            ClassificacoesInjustificadas += ItemFalta.Faltas_Injustificadas
                        End If
                    Next
                End If


                Dim CLASSIFICACOES As XElement = <Classificacoes>
                                                      <%= DISCIPLINA %>
                                                      <Classificacao><%= Mid(If(NOTA = "0", "", NOTA), 1, 32) %></Classificacao>
                                                      <%= AVERBAMENTO %>
                                                      <FaltasJustificadas>
                                                          <%= IIf(ClassificacoesJustificadas > 300, 300, ClassificacoesJustificadas) %>
                                                      </FaltasJustificadas>
                                                      <FaltasInjustificadas>
                                                          <%= IIf(ClassificacoesInjustificadas > 300, 300, ClassificacoesInjustificadas) %>
                                                      </FaltasInjustificadas>
                                                  </Classificacoes>


                Lista.Add(CLASSIFICACOES)


            End If


        Next


        If TemClassificacoesDisciplinas Then


            ListaRetorno.Add(<AvaliacaoDesc><TipoAval><%= TipoAval %></TipoAval>
                                   <%= Lista %>
                               </AvaliacaoDesc>)


        End If


        Return ListaRetorno
    End Function

    ''' <summary>
    ''' Builds the EX block for a secondary student from Nota_Exame alone, writing 0 for both
    ''' absence counts.
    ''' </summary>
    Public Function ClassificacoesSecundario_EX(IDTurma As Integer, ListaClassificacoes As List(Of DTOClassificacoesMISI), ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)
        Dim Lista As New List(Of XElement)
        Dim ListaRetorno As New List(Of XElement)

        Dim TipoAval As String = "EX"

        Dim MISIServices As New MISIService

        Dim TemClassificacoesDisciplinas As Boolean = False
        For Each Item As DTOClassificacoesMISI In ListaClassificacoes
            If Not (Trim(Item.CodMISI_Disc) = "" Or Item.CodMISI_Disc = "0") Then


                Dim NOTA As String = ""
                ' "-2", "-1", empty and "0" all give an empty grade. Other values, including other
                ' negative strings, are kept and cut to 32 characters.
                If Not {"-2", "-1", "", "0"}.Contains(Item.Nota_Exame) Then
                    NOTA = Mid(Item.Nota_Exame, 1, 32)
                End If

                ' The flag is set for every item with a valid discipline code, even when its grade
                ' ends up empty.
                TemClassificacoesDisciplinas = True


                Dim DISCIPLINA As XElement = Nothing
                Dim AVERBAMENTO As XElement = Nothing


                If Not Trim(Item.Parametro_Disciplina) = "" Then
                    DISCIPLINA = <Disciplina Parametro=<%= Item.Parametro_Disciplina %>><%= Item.CodMISI_Disc %></Disciplina>
                Else
                    DISCIPLINA = <Disciplina><%= Item.CodMISI_Disc %></Disciplina>
                End If


                Dim CLASSIFICACOES As XElement = <Classificacoes>
                                                     <%= DISCIPLINA %>
                                                     <Classificacao><%= If(NOTA = "0", "", NOTA) %></Classificacao>
                                                     <%= AVERBAMENTO %>
                                                     <FaltasJustificadas>0</FaltasJustificadas>
                                                     <FaltasInjustificadas>0</FaltasInjustificadas>
                                                 </Classificacoes>


                Lista.Add(CLASSIFICACOES)


            End If


        Next


        If TemClassificacoesDisciplinas Then


            ListaRetorno.Add(<AvaliacaoDesc><TipoAval><%= TipoAval %></TipoAval>
                                   <%= Lista %>
                               </AvaliacaoDesc>)


        End If


        Return ListaRetorno

    End Function

#End Region


#Region "Outras Informações"

    ''' <summary>
    ''' Builds the OutraInformacao element. Computador, Internet and numSNS are always present,
    ''' while each optional child is added only when its value qualifies; the Nothing ones are
    ''' omitted.
    ''' </summary>
    Public Function OutraInformacao(SubsidioEntidade As Integer, SubsidioNumero As String, EscalaoEIniciativas As Integer, EscalaoAbono As Integer, TemComputador As Boolean, TemInternet As Boolean, nif As Integer, sns As String, numUnicoMISI As String) As XElement

        Dim NISS As XElement = Nothing
        Dim NCGA As XElement = Nothing
        Dim EscalaoPSE As XElement = Nothing
        Dim EscalaoAbonoFamilia As XElement = Nothing
        Dim nifXml As XElement = Nothing
        Dim numUnicoMISIXml As XElement = Nothing


        ' Entity 2 fills NISS and entity 3 fills NCGA, each passed through
        ' UtilXml.ColocaZerosAEsquerda with length 11. Any other entity adds neither element.
        Select Case SubsidioEntidade

            Case 2

                NISS = <NISS><%= UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>

            Case 3

                NCGA = <NCGA><%= UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>

        End Select


        If Not String.IsNullOrEmpty(numUnicoMISI) Then
            ' Tab characters are removed first, then leading and trailing spaces are trimmed.
            numUnicoMISIXml = <NumUnicoAluno><%= Trim(RTrim(LTrim(Replace(numUnicoMISI, Chr(9), "")))) %></NumUnicoAluno>
        End If


        ' A zero EscalaoAbono means no EscalaoAbonoFamilia element is written.
        If EscalaoAbono <> 0 Then
            EscalaoAbonoFamilia = <EscalaoAbonoFamilia><%= EscalaoAbono %></EscalaoAbonoFamilia>
        End If


        ' Only nine-digit values from 100000000 to 999999999 are written, so 12345678 or a
        ' negative value is dropped.
        If nif > 99999999 AndAlso nif <= 999999999 Then
            nifXml = <NIF><%= nif %></NIF>
        End If


        ' The child order is fixed here. numSNS is emitted even when sns is empty, in which case
        ' the element has no text.
        Dim OUTRAINFORMACAOXml As XElement = <OutraInformacao>
                                              <Computador><%= UtilXml.ConvertBooleanParaTexto(TemComputador) %></Computador>
                                              <Internet><%= UtilXml.ConvertBooleanParaTexto(TemInternet) %></Internet>
                                              <%= NISS %>
                                              <%= NCGA %>
                                              <%= EscalaoPSE %>
                                              <%= EscalaoAbonoFamilia %>
                                              <%= nifXml %>
                                              <numSNS><%= sns %></numSNS>
                                              <%= numUnicoMISIXml %>
                                          </OutraInformacao>



        Return OUTRAINFORMACAOXml

    End Function

#End Region


End Class
