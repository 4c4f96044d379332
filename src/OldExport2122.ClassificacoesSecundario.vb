' Builds XML fragments for a student export. Each classification method filters grade rows and
' emits one Classificacoes element per subject, holding a Disciplina, a Classificacao, an optional
' Averbamento and absence counts. It wraps these in an AvaliacaoDesc tagged with the evaluation
' type and returns a list that stays empty when no row qualifies. The variants differ in which
' grade field they read and how absences are summed: per period, across the year, or not at all
' for exams. OutraInformacao separately assembles optional student data, where any element left as
' Nothing simply drops out of the literal. The methods share no state, and each call builds fresh
' lists.
Imports System.Xml.Linq
Imports InovarServices
Imports InovarServices.DALDTOs
Imports InovarServices.EnsinoSecundario
Imports InovarDal.DALIDENT
Imports InovarServices.SITUACOESDTOs
Imports System.Data.SqlClient
Imports SubSonic
Imports InovarServices.SLDDTOs


Partial Public Class OldExport2122

    Function Classificacoes_EX(ByVal AlunosPrimeiroCiclo As Boolean,
                               ByVal Profissional As Boolean, ByVal IdAno As Integer,
                              ByVal IDMatricula As Integer,
                              ByVal ListaClassificacoes As Dictionary(Of Integer, List(Of DTOClassificacoesMISI)),
                              ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI)),
                              acores As Boolean) As List(Of XElement)

        ' Ano9 never changes from True, so the test below leaves Classificacao empty when
        ' Profissional is True and reads exam grades only for non-professional students.
        Dim Ano9 As Boolean = True
        Dim Lista As New List(Of XElement)
        Dim ListaClassificacoes_AV As New List(Of XElement)
        Dim TipoAval As String
        Dim nomeAno As New NomeAnoEscolar(IdAno)
        TipoAval = "EX"
        ' A matricula with no entry in the dictionary yields an empty list, not an empty
        ' AvaliacaoDesc.
        If ListaClassificacoes.ContainsKey(IDMatricula) Then
            Dim Existe As Boolean = False
            For Each DTOCLASS As DTOClassificacoesMISI In ListaClassificacoes(IDMatricula)
                ' A row whose MISI subject code is blank or "0" cannot be reported, so it is
                ' skipped here, as in every method of this class.
                If Trim(DTOCLASS.CodMISI_Disc) = "" Or DTOCLASS.CodMISI_Disc = "0" Then Continue For
                If AlunosPrimeiroCiclo Then
                    ' First-cycle students report only the subjects whose FK_Disciplina is in this
                    ' fixed set, and their other rows are dropped.
                    If Not {4, 5, 168}.Contains(DTOCLASS.FK_Disciplina) Then
                        Continue For
                    End If
                End If
                ' Existe is set only after the filters, so the AvaliacaoDesc wrapper is produced
                ' only if at least one row survived.
                Existe = True
                Dim X1 As XElement = Nothing
                Dim X2 As XElement = Nothing
                ' The Parametro attribute is written only when the subject parameter has non-blank
                ' text.
                If Trim(DTOCLASS.Parametro_Disciplina) <> "" Then
                    X1 = <Disciplina Parametro=<%= DTOCLASS.Parametro_Disciplina %>><%= DTOCLASS.CodMISI_Disc %></Disciplina>
                Else
                    X1 = <Disciplina><%= DTOCLASS.CodMISI_Disc %></Disciplina>
                End If

                Dim Classificacao As String = ""
                If Ano9 = Profissional Then
                    Classificacao = ""
                Else
                    ' The phase-two exam grade wins, and Nota_Exame is the fallback; "-2", "-1"
                    ' and empty mean no grade. For example, phase two "-1" with Nota_Exame "14"
                    ' gives "14", while phase two "12" gives "12" whatever the other value is.
                    If Not {"-2", "-1", ""}.Contains(DTOCLASS.NotaExameFaseDois) Then
                        Classificacao = Mid(DTOCLASS.NotaExameFaseDois, 1, 32)
                    End If
                    If Classificacao = "" AndAlso Not {"-2", "-1", ""}.Contains(DTOCLASS.Nota_Exame) Then
                        Classificacao = Mid(DTOCLASS.Nota_Exame, 1, 32)
                    End If
                End If
                ' Any other negative text that got through is cleared, so negative grades are
                ' never exported.
                If Classificacao.StartsWith("-") Then Classificacao = ""
                ' A grade of "0" is written as an empty Classificacao and longer text is cut to 32
                ' characters; X2 is never set here, so no Averbamento appears, and absences are
                ' fixed at 0.
                Dim X As XElement = <Classificacoes>
                                        <%= X1 %>
                                        <Classificacao><%= Mid(If(Classificacao = "0", "", Classificacao), 1, 32) %></Classificacao>
                                        <%= X2 %>
                                        <FaltasJustificadas>0</FaltasJustificadas>
                                        <FaltasInjustificadas>0</FaltasInjustificadas>
                                    </Classificacoes>
                ListaClassificacoes_AV.Add(X)
            Next
            If Existe Then
                ' TipoAval is "EX", so the exam grades are grouped under that evaluation type.
                Dim AVAL As XElement = <AvaliacaoDesc>
                                           <TipoAval><%= TipoAval %></TipoAval>
                                           <%= ListaClassificacoes_AV %>
                                       </AvaliacaoDesc>
                Lista.Add(AVAL)
            End If
        End If
        Return Lista

    End Function
    Public Function ClassificacoesSecundario(ByVal TipoAval As String, ByVal IDTurma As Integer, ByVal IDMatricula As Integer,
                                             ByVal ListaClassificacoes As List(Of DTOClassificacoesMISI), ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)
        Dim Lista As New List(Of XElement)
        Dim ListaClassificacoes_AV As New List(Of XElement)
        Dim Periodolectivo As Integer = 0
        ' Only "P1" to "P3" set a period; any other TipoAval leaves 0, so only absence records
        ' whose Periodo_Lectivo is 0 are summed for it.
        Select Case TipoAval
            Case "P1" : Periodolectivo = 1
            Case "P2" : Periodolectivo = 2
            Case "P3" : Periodolectivo = 3
        End Select
        Dim Existe As Boolean = False
        For Each DTOCLASS As DTOClassificacoesMISI In ListaClassificacoes
            ' Subjects flagged as not shown are left out before any other check.
            If Not DTOCLASS.Mostra_Disciplina Then Continue For
            If Trim(DTOCLASS.CodMISI_Disc) = "" Or DTOCLASS.CodMISI_Disc = "0" Then Continue For
            Existe = True
            Dim X1 As XElement = Nothing
            Dim X2 As XElement = Nothing
            If Trim(DTOCLASS.Parametro_Disciplina) <> "" Then
                X1 = <Disciplina Parametro=<%= DTOCLASS.Parametro_Disciplina %>><%= DTOCLASS.CodMISI_Disc %></Disciplina>
            Else
                X1 = <Disciplina><%= DTOCLASS.CodMISI_Disc %></Disciplina>
            End If
            ' A non-zero FK_Alinea adds an Averbamento holding the subject's alinea text, cut to
            ' 255 characters.
            If DTOCLASS.FK_Alinea <> 0 Then
                X2 = <Averbamento><%= Mid(DTOCLASS.Alinea_Disciplina, 1, 255) %></Averbamento>
            End If
            ' ALTERAÇÃO  :      31-07-2014 REPLICA DA ALTERAÇÃO DO DIA 29-07-2014 MÁXIMO DE 300 FALTAS
            Dim Faltas_Justificadas As Integer = 0
            ' Absences are summed over every record of this matricula with the same class, the
            ' same curricular matrix entry and the chosen period. When written, each total is
            ' capped at 300, so 312 is exported as 300.
            Dim Faltas_Injustificadas As Integer = 0
            If ListaFaltas.ContainsKey(IDMatricula) Then
                For Each FAL As DTOFaltasMISI In ListaFaltas(IDMatricula)
                    If FAL.FK_Turma = IDTurma And FAL.FK_MatrizCurricular = DTOCLASS.FK_MatrizCurricular And FAL.Periodo_Lectivo = Periodolectivo Then
                        Faltas_Justificadas += FAL.Faltas_Justificadas
                        Faltas_Injustificadas += FAL.Faltas_Injustificadas
                    End If
                Next
            End If
            ' ALTERAÇÃO 3.1  fim
            Dim X As XElement = <Classificacoes>
                                    <%= X1 %>
                                    <Classificacao><%= Mid(If(DTOCLASS.Nota_Disciplina = "0", "", DTOCLASS.Nota_Disciplina), 1, 32) %></Classificacao>
                                    <%= X2 %>
                                    <FaltasJustificadas><%= IIf(Faltas_Justificadas > 300, 300, Faltas_Justificadas) %></FaltasJustificadas>
                                    <FaltasInjustificadas><%= IIf(Faltas_Injustificadas > 300, 300, Faltas_Injustificadas) %></FaltasInjustificadas>
                                </Classificacoes>
            ' Elements follow the order of ListaClassificacoes, so that input order fixes the
            ' subject order in the XML.
            ListaClassificacoes_AV.Add(X)
        Next
        ' With no qualifying row, the returned list is empty rather than holding a bare
        ' AvaliacaoDesc.
        If Existe Then
            Dim AVAL As XElement = <AvaliacaoDesc>
                                       <TipoAval><%= TipoAval %></TipoAval>
                                       <%= ListaClassificacoes_AV %>
                                   </AvaliacaoDesc>
            Lista.Add(AVAL)
        End If
        Return Lista
    End Function
    ''' <summary>
    ''' Final-grade variant: it applies no Mostra_Disciplina filter and writes no Averbamento.
    ''' </summary>
    Function ClassificacoesSecundario_FN(ByVal IDTurma As Integer, ByVal IDMatricula As Integer, ByVal IDAluno As Integer, ByVal ListaClassificacoes As List(Of DTOClassificacoesMISI), ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)
        Dim Lista As New List(Of XElement)
        Dim ListaClassificacoes_AV As New List(Of XElement)
        Dim TipoAval As String = "FN"
        Dim P As New MISIService
        Dim Existe As Boolean = False
        For Each DTOCLASS As DTOClassificacoesMISI In ListaClassificacoes
            If Trim(DTOCLASS.CodMISI_Disc) = "" Or DTOCLASS.CodMISI_Disc = "0" Then Continue For
            Existe = True
            Dim X1 As XElement = Nothing
            Dim X2 As XElement = Nothing
            If Trim(DTOCLASS.Parametro_Disciplina) <> "" Then
                X1 = <Disciplina Parametro=<%= DTOCLASS.Parametro_Disciplina %>><%= DTOCLASS.CodMISI_Disc %></Disciplina>
            Else
                X1 = <Disciplina><%= DTOCLASS.CodMISI_Disc %></Disciplina>
            End If
            ' The final grade is taken as stored, and only the "0" check and the 32-character cut
            ' are applied when it is written.
            Dim Classificacao As String = DTOCLASS.NotaFinal_Disciplina
            ' ALTERAÇÃO  :      31-07-2014 REPLICA DA ALTERAÇÃO DO DIA 29-07-2014 MÁXIMO DE 300 FALTAS
            Dim Faltas_Justificadas As Integer = 0
            Dim Faltas_Injustificadas As Integer = 0
            If ListaFaltas.ContainsKey(IDMatricula) Then
                For Each FAL As DTOFaltasMISI In ListaFaltas(IDMatricula)
                    ' Unlike the per-period method, this sums every record in period 3 or below
                    ' for the class and matrix entry, so the yearly total combines P1 to P3. For
                    ' example, 4, 6 and 5 justified absences give 15, and the total is still
                    ' capped at 300.
                    If FAL.FK_Turma = IDTurma And FAL.FK_MatrizCurricular = DTOCLASS.FK_MatrizCurricular And FAL.Periodo_Lectivo <= 3 Then
                        Faltas_Justificadas += FAL.Faltas_Justificadas
                        Faltas_Injustificadas += FAL.Faltas_Injustificadas
                    End If
                Next
            End If
            ' ALTERAÇÃO 3.1  fim
            Dim X As XElement = <Classificacoes>
                                    <%= X1 %>
                                    <Classificacao><%= Mid(If(Classificacao = "0", "", Classificacao), 1, 32) %></Classificacao>
                                    <%= X2 %>
                                    <FaltasJustificadas><%= IIf(Faltas_Justificadas > 300, 300, Faltas_Justificadas) %></FaltasJustificadas>
                                    <FaltasInjustificadas><%= IIf(Faltas_Injustificadas > 300, 300, Faltas_Injustificadas) %></FaltasInjustificadas>
                                </Classificacoes>
            ListaClassificacoes_AV.Add(X)
        Next
        ' TipoAval is fixed to "FN" for the wrapper.
        If Existe Then
            Dim AVAL As XElement = <AvaliacaoDesc>
                                       <TipoAval><%= TipoAval %></TipoAval>
                                       <%= ListaClassificacoes_AV %>
                                   </AvaliacaoDesc>
            Lista.Add(AVAL)
        End If
        Return Lista
    End Function
    ''' <summary>
    ''' Exam variant for secondary students: it reads only Nota_Exame, ignores phase two and
    ''' absences, and reports every row with a usable subject code.
    ''' </summary>
    Public Function ClassificacoesSecundario_EX(ByVal IDTurma As Integer, ByVal ListaClassificacoes As List(Of DTOClassificacoesMISI), ByVal ListaFaltas As Dictionary(Of Integer, List(Of DTOFaltasMISI))) As List(Of XElement)
        Dim Lista As New List(Of XElement)
        Dim ListaClassificacoes_AV As New List(Of XElement)
        Dim TipoAval As String = "EX"
        Dim P As New MISIService
        Dim Existe As Boolean = False
        For Each DTOCLASS As DTOClassificacoesMISI In ListaClassificacoes
            If Trim(DTOCLASS.CodMISI_Disc) = "" Or DTOCLASS.CodMISI_Disc = "0" Then Continue For
            Dim ClassificacaoExame As String = ""
            ' Here "0" is also rejected along with "-2", "-1" and empty, so such a grade yields an
            ' empty Classificacao. Other values, including other negatives, pass through cut to 32
            ' characters.
            If Not {"-2", "-1", "", "0"}.Contains(DTOCLASS.Nota_Exame) Then
                ClassificacaoExame = Mid(DTOCLASS.Nota_Exame, 1, 32)
            End If
            ' Existe is set before the grade is known, so a subject with no exam grade still
            ' produces a Classificacoes element with an empty grade.
            Existe = True
            Dim X1 As XElement = Nothing
            Dim X2 As XElement = Nothing
            If Trim(DTOCLASS.Parametro_Disciplina) <> "" Then
                X1 = <Disciplina Parametro=<%= DTOCLASS.Parametro_Disciplina %>><%= DTOCLASS.CodMISI_Disc %></Disciplina>
            Else
                X1 = <Disciplina><%= DTOCLASS.CodMISI_Disc %></Disciplina>
            End If
            ' ALTERAÇÃO 3.1  fim
            Dim X As XElement = <Classificacoes>
                                    <%= X1 %>
                                    <Classificacao><%= If(ClassificacaoExame = "0", "", ClassificacaoExame) %></Classificacao>
                                    <%= X2 %>
                                    <FaltasJustificadas>0</FaltasJustificadas>
                                    <FaltasInjustificadas>0</FaltasInjustificadas>
                                </Classificacoes>

            ListaClassificacoes_AV.Add(X)
        Next
        If Existe Then
            ' Rows are grouped under TipoAval "EX", the same tag Classificacoes_EX uses.
            Dim AVAL As XElement = <AvaliacaoDesc>
                                       <TipoAval><%= TipoAval %></TipoAval>
                                       <%= ListaClassificacoes_AV %>
                                   </AvaliacaoDesc>
            Lista.Add(AVAL)
        End If
        Return Lista
    End Function
    Public Function OutraInformacao(ByVal SubsidioEntidade As Integer, ByVal SubsidioNumero As String, ByVal EscalaoEIniciativas As Integer, ByVal EscalaoAbono As Integer, ByVal TemComputador As Boolean, ByVal TemInternet As Boolean, nif As Integer, sns As String, ByVal numUnicoMISI As String) As XElement
        Dim Niss As XElement = Nothing
        Dim NumeroCGEA As XElement = Nothing
        Dim EscalaoEIniciativasMusicais As XElement = Nothing
        Dim EscalaoAbonoFamilia As XElement = Nothing
        Dim nifElement As XElement = Nothing
        Dim NumUnicoAlunoElement As XElement = Nothing

        ' At most one of NISS or NCGA is produced, chosen by the subsidy entity. The number is
        ' passed through UtilXml.ColocaZerosAEsquerda with width 11, and any other entity value
        ' produces neither element.
        Select Case SubsidioEntidade
            Case DTOSUBSIDIOS.ESCOLHA.NISS : Niss = <NISS><%= InovarServices.UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11) %></NISS>
            Case DTOSUBSIDIOS.ESCOLHA.NCGA : NumeroCGEA = <NCGA><%= InovarServices.UtilXml.ColocaZerosAEsquerda(SubsidioNumero, 11) %></NCGA>
        End Select
        ' Tabs are removed and surrounding spaces trimmed before the number is written; a null or
        ' empty value omits NumUnicoAluno.
        If Not String.IsNullOrEmpty(numUnicoMISI) Then
            NumUnicoAlunoElement = <NumUnicoAluno><%= Trim(RTrim(LTrim(Replace(numUnicoMISI, vbTab, "")))) %></NumUnicoAluno>
        End If
        ' An allowance bracket of 0 means none, and the element is omitted.
        If EscalaoAbono <> 0 Then EscalaoAbonoFamilia = <EscalaoAbonoFamilia><%= EscalaoAbono %></EscalaoAbonoFamilia>

        ' NIF is written only when it has exactly nine digits, from 100000000 to 999999999. For
        ' example, 123456789 is kept, while 12345678 or 0 omits the element.
        If nif > 99999999 AndAlso nif <= 999999999 Then
            nifElement = <NIF><%= nif %></NIF>
        End If
        ' The literal fixes the element order. Computador, Internet and numSNS are always present,
        ' and numSNS is written even when sns is empty, while Nothing elements are left out.
        Dim OutraInfo As XElement = <OutraInformacao>
                                        <Computador><%= InovarServices.UtilXml.ConvertBooleanParaTexto(TemComputador) %></Computador>
                                        <Internet><%= InovarServices.UtilXml.ConvertBooleanParaTexto(TemInternet) %></Internet>
                                        <%= Niss %>
                                        <%= NumeroCGEA %>
                                        <%= EscalaoEIniciativasMusicais %>
                                        <%= EscalaoAbonoFamilia %>
                                        <%= nifElement %>
                                        <numSNS><%= sns %></numSNS>
                                        <%= NumUnicoAlunoElement %>
                                    </OutraInformacao>
        Return OutraInfo
    End Function

End Class
