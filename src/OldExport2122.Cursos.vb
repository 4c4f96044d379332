' Builds the XElement fragments for a per-student export. Matricula_DecLei357 assembles a whole
' InformacaoEscolar element: a situation state and date taken from a MatriculaDecLei357 record,
' class entries from InscricaoTurmaDecLei357, and an EnsinoMatricula block from RegularDecLei357.
' Each other function returns one EnsinoMatricula element on its own. They either map internal
' year IDs to cycle and year numbers, or read a type and course pair from ServicoMISI or other
' services, then place it under Basico or Secundario. The functions share no state apart from the
' ServicoMISI member, which the CEF, vocational and EFA builders call.
Imports InovarDal.DALENSINOBASICO
Imports InovarServices
Imports InovarServices.GLOBAL_
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections

Partial Public Class OldExport2122


    ''' <summary>
    ''' Returns the full InformacaoEscolar element. The situation date and state come from one
    ''' record, and at moments 2 to 4 class entries are added. DataMaxima must be a string CDate can
    ''' parse whenever MomentoExportacao is 2 or more.
    ''' </summary>
    Function Matricula_DecLei357(ByVal MomentoExportacao As Integer,
                                 ByVal CodigoEscola As String, ByVal AnoLectivo As Integer, ByVal IDMatricula As Integer, ByVal IDModalidade As Integer,
                                 ByVal CodigoTurmaMisi As String, ByVal DataMaxima As String, ByVal DataLimiteMomentoZero As String) As XElement

        ' NumeroMatriculas is always written as 1.
        Dim numMat As Integer = 1

        Dim dMatricula As String = ""

        ' At moment 4 DataMaxima is replaced with the last day of July of the year after
        ' AnoLectivo. Because + binds tighter than &, AnoLectivo + 1 is added before
        ' concatenation. Every other moment keeps the DataMaxima that was passed in.
        Select Case MomentoExportacao
            Case 4
                DataMaxima = UtilService.CDateMinha("31-07-" & AnoLectivo + 1)
            Case 2
            Case 3

        End Select



        Dim situacao As XElement = Nothing
        Dim Transicao As XElement = Nothing
        ' At moments 2 to 4 the class is listed with the subjects and grades of period P1 to P3.
        Dim lstInscricoes As List(Of XElement) = If(MomentoExportacao >= 2, InscricaoTurmaDecLei357(IDMatricula, CDate(DataMaxima), "P" & (MomentoExportacao - 1), CodigoTurmaMisi), Nothing)

        ' Stays 1 unless a final course date exists.
        Dim SituacaoUltimoEstado As Integer = 1
        Dim Matricula = New MatriculaDecLei357(IDMatricula)
        ' The start date is used first. If it is absent, DataLimiteMomentoZero is used instead.
        ' That string must also parse with CDate at the situation step.
        If Matricula.DataMatriculaHasValue Then
            dMatricula = Matricula.DataMatricula.To_ddmmyyyy_ZeroPadded
        End If
        If dMatricula = "" Then
            dMatricula = DataLimiteMomentoZero
        End If


        ' A final course date overrides whichever date was chosen above and decides the state.
        ' Aprovado True gives 4, while Aprovado False or no Aprovado value gives 5. With no final
        ' date the state stays 1 and the date stays the start or fallback date.
        If Matricula.DataFinalCursoHasValue Then


            dMatricula = Matricula.DataFinalCurso.To_ddmmyyyy_ZeroPadded

            If Matricula.AprovadoHasValue Then
                SituacaoUltimoEstado = IIf(Matricula.Aprovado, 4, 5)
            Else
                SituacaoUltimoEstado = 5
            End If



        End If

        ' The chosen string is parsed with CDate and reformatted by UtilXml.FormataData for the
        ' DataAnotacao attribute. The state number is the element's text.
        situacao = New XElement("SituacaoActual",
                                                               New XAttribute("DataAnotacao", UtilXml.FormataData(CDate(dMatricula))),
                                                                SituacaoUltimoEstado)


        ' The modality ID is passed through unchanged as the DL357 Modalidade value.
        Dim EnsinoMatricula As XElement = RegularDecLei357(IDModalidade)


        ' An embedded Nothing adds no content. So Transicao adds nothing, and below moment 2
        ' InscricaoTurmas is emitted as an empty element. The worker, SASE, special-needs,
        ' alternative-curriculum and AEC fields are fixed values, not read from the record.
        Return <InformacaoEscolar>
                   <Escola><%= CodigoEscola %></Escola>
                   <%= EnsinoMatricula %>
                   <NumeroMatriculas><%= numMat %></NumeroMatriculas>
                   <%= situacao %>
                   <%= Transicao %>
                   <TrabEstudante><%= UtilXml.ConvertBooleanParaTexto(False) %></TrabEstudante>
                   <BeneficiarioSASE>0</BeneficiarioSASE>
                   <NecessidadesEspeciais ReduzTurma="2">
                       <%= UtilXml.ConvertBooleanParaTexto(False) %>
                   </NecessidadesEspeciais>
                   <CurriculoAlternativo><%= UtilXml.ConvertBooleanParaTexto(False) %></CurriculoAlternativo>
                   <AEC>false</AEC>
                   <InscricaoTurmas><%= lstInscricoes %></InscricaoTurmas>
               </InformacaoEscolar>

    End Function

    Function RegularPre() As XElement
        Return <EnsinoMatricula><PreEscolar/></EnsinoMatricula>
    End Function
    ''' <summary>
    ''' Maps IDAno 5 to 13 onto AnoEB 1 to 9, always IDAno minus 4. IDs 5 to 8 give cycle 1, 9 and
    ''' 10 give cycle 2, and 11 to 13 give cycle 3. For example, IDAno 10 yields CicloEB 2 and AnoEB
    ''' 6. Any other ID leaves both at 0.
    ''' </summary>
    Function RegularEB(ByVal IDAno As Integer) As XElement
        Dim CicloEB As Integer = 0
        Dim AnoEB As Integer = 0

        Select Case IDAno
            Case 5
                CicloEB = 1
                AnoEB = 1

            Case 6
                CicloEB = 1
                AnoEB = 2

            Case 7
                CicloEB = 1
                AnoEB = 3

            Case 8
                CicloEB = 1
                AnoEB = 4

            Case 9
                CicloEB = 2
                AnoEB = 5

            Case 10
                CicloEB = 2
                AnoEB = 6

            Case 11
                CicloEB = 3
                AnoEB = 7

            Case 12
                CicloEB = 3
                AnoEB = 8

            Case 13
                CicloEB = 3
                AnoEB = 9
        End Select

        Return <EnsinoMatricula>
                   <Basico>
                       <RegularEB>
                           <CicloEB><%= CicloEB %></CicloEB>
                           <AnoEB><%= AnoEB %></AnoEB>
                       </RegularEB>
                   </Basico>
               </EnsinoMatricula>

    End Function
    ''' <summary>
    ''' Maps IDAno 14, 15 and 16 to years 10, 11 and 12; any other ID gives 0. The course type and
    ''' code come from the service using IDTurmaInicial alone.
    ''' </summary>
    Function RegularSecundario(ByVal IDAno As Integer, ByVal IDTurmaInicial As Integer, ByVal IDMatricula As Integer, ByVal DataMomento As DateTime) As XElement
        Dim ano As Integer = 0

        Dim xSecundario As XElement = Nothing

        Dim Servico As New InovarServices.EnsinoSecundario.MISIService
        Dim DadosDoCurso As DALDTOs.DTOCursosMisi = Nothing

        Select Case IDAno

            Case 14
                ano = 10

            Case 15
                ano = 11

            Case 16
                ano = 12

        End Select

        DadosDoCurso = Servico.DaTipoDoCursoECodigoMisiPelaTurma(IDTurmaInicial)

        ' TipoCurso selects the child element: "CH" gives RegularCH, "T" gives RegularTecnologico
        ' and "A" gives Artistico with Modalidade fixed at 1. Any other type leaves xSecundario
        ' Nothing, so Secundario is written empty.
        Select Case DadosDoCurso.TipoCurso
            Case "CH"
                Dim xRegularCH As XElement

                xRegularCH = <RegularCH>
                                 <Ano><%= ano %></Ano>
                                 <Curso><%= DadosDoCurso.codigoCursoMISI %></Curso>
                             </RegularCH>


                xSecundario = xRegularCH

            Case "T"
                xSecundario = <RegularTecnologico>
                                  <Ano><%= ano %></Ano>
                                  <Curso><%= DadosDoCurso.codigoCursoMISI %></Curso>
                              </RegularTecnologico>
            Case "A"

                xSecundario = <Artistico>
                                  <Modalidade>1</Modalidade>
                                  <Ano><%= ano %></Ano>
                                  <Curso><%= DadosDoCurso.codigoCursoMISI %></Curso>
                              </Artistico>
            Case Else

        End Select

        Return <EnsinoMatricula>

                       <Secundario>
                           <%= xSecundario %>
                       </Secundario>
                   </EnsinoMatricula>
    End Function

    ''' <summary>
    ''' The service list must hold at least two values, read as index 0 for type and index 1 for
    ''' course. IDAno 42 to 45 place the pair under Secundario/CEF. Every other IDAno places the
    ''' same pair under Basico/CEFEB.
    ''' </summary>
    Function RegularCEF(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement

        Dim CEFTipo As Integer = 0
        Dim CEFCurso As Integer = 0
        Dim xCEF As XElement = Nothing

        Dim tc As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_CEF(IDTurma)

        CEFTipo = tc(0)
        CEFCurso = tc(1)

        Select IDAno

            Case 42, 43, 44, 45
                xCEF = <EnsinoMatricula>
                           <Secundario>
                               <CEF>
                                   <Tipo><%= CEFTipo %></Tipo>
                                   <Curso><%= CEFCurso %></Curso>
                               </CEF>
                           </Secundario>
                       </EnsinoMatricula>
            Case Else
                xCEF = <EnsinoMatricula>
                           <Basico>
                               <CEFEB>
                                   <Tipo><%= CEFTipo %></Tipo>
                                   <Curso><%= CEFCurso %></Curso>
                               </CEFEB>
                           </Basico>

                       </EnsinoMatricula>
        End Select


        Return xCEF
    End Function
    ''' <summary>
    ''' Reads the same type and course pair from the vocational lookup and always places it under
    ''' Secundario/CEF, whatever IDAno is.
    ''' </summary>
    Function SecVocacional(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement

        Dim CEFTipo As Integer = 0
        Dim CEFCurso As Integer = 0
        Dim RegularVoc As XElement = Nothing

        Dim tc As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_Vocacional(IDTurma)

        CEFTipo = tc(0)
        CEFCurso = tc(1)



        RegularVoc = <EnsinoMatricula>
                         <Secundario>
                             <CEF>
                                 <Tipo><%= CEFTipo %></Tipo>
                                 <Curso><%= CEFCurso %></Curso>
                             </CEF>
                         </Secundario>
                     </EnsinoMatricula>

        Return RegularVoc
    End Function
    ''' <summary>
    ''' A vocational type of 5, 6 or 8 goes to SecVocacional, which runs the service lookup again
    ''' and returns the Secundario/CEF form. Any other type is written under Basico/CEFEB. The
    ''' course is read only on that path.
    ''' </summary>
    Function RegularVocacional(ByVal IDTurma As Integer, ByVal IDAno As Integer) As XElement

        Dim vocTipo As Integer = 0
        Dim vocCurso As Integer = 0
        Dim RegularVoc As XElement

        Dim tc As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_Vocacional(IDTurma)

        vocTipo = tc(0)
        If vocTipo.IsIn(5, 6, 8) Then

            RegularVoc = SecVocacional(IDTurma, IDAno)

            Return RegularVoc
        End If
        vocCurso = tc(1)

        RegularVoc = <EnsinoMatricula>
                         <Basico>
                             <CEFEB>
                                 <Tipo><%= vocTipo %></Tipo>
                                 <Curso><%= vocCurso %></Curso>
                             </CEFEB>
                         </Basico>
                     </EnsinoMatricula>
        Return RegularVoc
    End Function
    ''' <summary>
    ''' Takes the teaching level from the year when idAnoNaTurmaMatricula is nonzero, otherwise from
    ''' the class. The dictionary must contain all three cycle keys, since each is read with the
    ''' indexer.
    ''' </summary>
    Function RegularPIEFEB(ByVal IDTurma As Integer, ByVal idAnoNaTurmaMatricula As Integer) As XElement


        Dim servicoTurma As New InovarServices.EnsinoBasico.TurmaServiceNovoLayout()
        Dim nivelEnsino As Dictionary(Of InovarServices.EnsinoBasico.NivelEnsino, Boolean)


        If Not idAnoNaTurmaMatricula = 0 Then
            nivelEnsino = servicoTurma.VerificaNivelPeloAno(idAnoNaTurmaMatricula)
        Else
            nivelEnsino = servicoTurma.VerificaAnoTurmaPelaTurma(IDTurma)
        End If

        Dim cicloEb As Integer = 0

        ' Checks the cycles from first to third, so the first true flag wins. If none is true,
        ' CicloEB is written as 0.
        If nivelEnsino(InovarServices.EnsinoBasico.NivelEnsino.BasicoPrimeiroCiclo) = True Then
            cicloEb = 1
        ElseIf nivelEnsino(InovarServices.EnsinoBasico.NivelEnsino.BasicoSegundoCiclo) = True Then
            cicloEb = 2
        ElseIf nivelEnsino(InovarServices.EnsinoBasico.NivelEnsino.BasicoTerceiroCiclo) = True Then
            cicloEb = 3
        End If

        Return <EnsinoMatricula>
                   <Basico>
                       <PIEFEB>
                           <CicloEB><%= cicloEb %></CicloEB>
                       </PIEFEB>
                   </Basico>
               </EnsinoMatricula>

    End Function
    ''' <summary>
    ''' Maps IDAno 14, 15 and 16 to course years 1, 2 and 3; other IDs give 0. Left turns CodCurso
    ''' into its digit string and keeps at most six characters, so 12345678 becomes "123456".
    ''' </summary>
    Function SecundarioProfissional(ByVal IDAno As Integer, ByVal CodCurso As Integer) As XElement
        Dim ano As Integer = 0

        Select Case IDAno
            Case 14
                ano = 1

            Case 15
                ano = 2

            Case 16
                ano = 3

        End Select

        Return <EnsinoMatricula>

                       <Secundario>
                           <Profissional>
                               <Ano><%= ano %></Ano>
                               <Curso><%= Left(CodCurso, 6) %></Curso>
                           </Profissional>
                       </Secundario>
                   </EnsinoMatricula>
    End Function

    ''' <summary>
    ''' Writes the year, course and attendance regime exactly as passed, with no mapping.
    ''' </summary>
    Function SecundarioRecorrente(ByVal CodCurso As Integer, ByVal regime As Integer, ByVal ano As Integer) As XElement


        Return <EnsinoMatricula>

                       <Secundario>
                           <Recorrente>
                               <Ano><%= ano %></Ano>
                               <Rec_Curso><%= CodCurso %></Rec_Curso>
                               <RegimeFrequencia><%= regime %></RegimeFrequencia>
                           </Recorrente>
                       </Secundario>
                   </EnsinoMatricula>
    End Function

    ''' <summary>
    ''' A type of 99 from the EFA lookup produces the Secundario/EFA form with TipoEFA fixed at 1.
    ''' Any other type is written unchanged as TipoEFA under Basico/EFAEB.
    ''' </summary>
    Function RegularEFA(ByVal IDTurma As Integer) As XElement
        Dim tipo As Integer = 0
        Dim EFACurso As Integer = 0
        Dim xEFA As XElement = Nothing

        Dim tc As List(Of Integer) = ServicoMISI.Da_Tipo_Curso_EFA(IDTurma)

        tipo = tc(0)
        EFACurso = tc(1)

        If tc(0) = 99 Then
            xEFA = <EnsinoMatricula>
                       <Secundario>
                           <EFA>
                               <TipoEFA>1</TipoEFA>
                               <Curso><%= EFACurso %></Curso>
                           </EFA>
                       </Secundario>
                   </EnsinoMatricula>

        Else
            xEFA = <EnsinoMatricula>
                       <Basico>
                           <EFAEB>
                               <TipoEFA><%= tipo %></TipoEFA>
                               <Curso><%= EFACurso %></Curso>
                           </EFAEB>
                       </Basico>
                   </EnsinoMatricula>

        End If

        Return xEFA
    End Function

    Function RegularDecLei357(ByVal Modalidade As Integer) As XElement

        Return <EnsinoMatricula>

                       <Secundario>
                           <DL357>
                               <Modalidade><%= Modalidade %></Modalidade>
                           </DL357>
                       </Secundario>
                   </EnsinoMatricula>
    End Function


    ''' <summary>
    ''' Reads the course from the record's class and the cycle from Fk_Nivel. Fk_Nivel is checked
    ''' from first to third cycle, and the first true flag wins. AnoEB uses the same offset as
    ''' RegularEB, so Fk_Nivel 10 gives AnoEB 6.
    ''' </summary>
    Public Function RegularEBEnsinoArticuladoIntegrado(pkMatricula As Integer) As XElement

        Dim Servico As New InovarServices.GLOBAL_.MISI.CursoArtistico
        Dim estServico As New InovarServices.EnsinoBasico.TurmaServiceNovoLayout()

        Dim matricula As Matricula = New Matricula(pkMatricula)
        Dim cursoArt As InovarServices.GLOBAL_.MISI.CursoArtistico.CursoArtisticoDetalhes = Servico.GetCursoDaTurma(matricula.Fk_Turma)
        Dim nivelEnsino As Dictionary(Of InovarServices.EnsinoBasico.NivelEnsino, Boolean) = estServico.VerificaNivelPeloAno(matricula.Fk_Nivel)
        Dim nivel As Integer = 0
        If nivelEnsino(InovarServices.EnsinoBasico.NivelEnsino.BasicoPrimeiroCiclo) Then
            nivel = 1
        ElseIf nivelEnsino(InovarServices.EnsinoBasico.NivelEnsino.BasicoSegundoCiclo) Then
            nivel = 2
        ElseIf nivelEnsino(InovarServices.EnsinoBasico.NivelEnsino.BasicoTerceiroCiclo) Then
            nivel = 3
        End If


        ' Caso o curso seja ‘Cursos de Música a funcionar em regime articulado’ não enviar a informação do nível de ensino, ciclo.
        Dim lst As List(Of XElement) = New List(Of XElement)

        ' The order in which items are added to the list sets the child element order. CicloEB,
        ' AnoEB and Regime, fixed at "1", come first when present, and Curso is always last.
        If cursoArt.CodCurso <> 7 Then

            lst.Add(New XElement("CicloEB", nivel))
            lst.Add(New XElement("AnoEB", matricula.Fk_Nivel - 4))
            lst.Add(New XElement("Regime", "1"))
        End If

        lst.Add(New XElement("Curso", cursoArt.CodCurso))



        Dim xml As XElement = <EnsinoMatricula>
                                  <Basico>
                                      <ArtisticoEB><%= lst %></ArtisticoEB>
                                  </Basico>
                              </EnsinoMatricula>

        Return xml


    End Function

End Class
