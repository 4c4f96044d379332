' Builds the XML fragments that describe an enrolment in special course types, namely
' basic-education PIEF, professional and recurrent secondary, EFA, DL357 and articulated artistic
' courses. Each public method returns its own EnsinoMatricula root whose Basico or Secundario
' branch holds the course-specific values. Some methods pass their arguments straight into the
' XML. Others first look up level flags, the course or the EFA type through the Inovar services
' and DAL classes. The methods share no state, so they can be called in any order.
Imports InovarDal
Imports InovarDal.DALENSINOBASICO

Imports System.Data.SqlClient
Imports InovarServices.GLOBAL_

Partial Public Class OldExport2425

    ''' <summary>
    ''' Gets level flags from the enrolment's year when idAnoNaTurmaMatricula is nonzero and from
    ''' the class otherwise. CicloEB is 1, 2 or 3 for the first of CicloEB, PreparatorioEB and
    ''' PreparatorioYEB that is True, checked in that order. It stays 0 when none is True. Indexing
    ''' the dictionary throws if a checked key is absent.
    ''' </summary>
    Public Function RegularPIEFEB(ByVal IDTurma As Integer, ByVal idAnoNaTurmaMatricula As Integer) As XElement
        Dim tempServiceEB As New InovarServices.EnsinoBasico.TurmaServiceNovoLayout
        Dim Nivel As Dictionary(Of InovarServices.EnsinoBasico.NivelEnsino, Boolean)

        If idAnoNaTurmaMatricula <> 0 Then
            Nivel = tempServiceEB.VerificaNivelPeloAno(idAnoNaTurmaMatricula)
        Else
            Nivel = tempServiceEB.VerificaAnoTurmaPelaTurma(IDTurma)
        End If

        Dim CicloEB As Integer = 0
        Dim True_ As Boolean = True

        If True_ = Nivel(InovarServices.EnsinoBasico.NivelEnsino.CicloEB) Then
            CicloEB = 1
        ElseIf True_ = Nivel(InovarServices.EnsinoBasico.NivelEnsino.PreparatorioEB) Then
            CicloEB = 2
        ElseIf True_ = Nivel(InovarServices.EnsinoBasico.NivelEnsino.PreparatorioYEB) Then
            CicloEB = 3
        End If

        Return <EnsinoMatricula>
                   <Basico>
                       <PIEFEB>
                           <CicloEB><%= CicloEB %></CicloEB>
                       </PIEFEB>
                   </Basico>
               </EnsinoMatricula>

    End Function

    ''' <summary>
    ''' IDAno is matched against the three CursoTec year values, and any other value leaves Ano at
    ''' 0. Curso is CodCurso converted to text and cut to its first six characters, so 12345678 is
    ''' written as 123456.
    ''' </summary>
    Public Function SecundarioProfissional(ByVal IDAno As Integer, ByVal CodCurso As Integer) As XElement
        Dim AnoSec As Integer = 0

        Select Case IDAno
            Case InovarServices.EnsinoBasico.NivelEnsino.CursoTec_1Ano
                AnoSec = 1
            Case InovarServices.EnsinoBasico.NivelEnsino.CursoTec_2Ano
                AnoSec = 2
            Case InovarServices.EnsinoBasico.NivelEnsino.CursoTec_3Ano
                AnoSec = 3
        End Select

        Return <EnsinoMatricula>
                   <Secundario>
                       <Profissional>
                           <Ano><%= AnoSec %></Ano>
                           <Curso><%= Left(CodCurso, 6) %></Curso>
                       </Profissional>
                   </Secundario>
               </EnsinoMatricula>
    End Function

    ''' <summary>
    ''' Copies the three arguments into the XML unchanged, with no lookup or validation.
    ''' </summary>
    Public Function SecundarioRecorrente(ByVal CodCurso As Integer, ByVal regime As Integer, ByVal ano As Integer) As XElement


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
    ''' Da_Tipo_Curso_EFA must return at least two items, because the first is read as the EFA type
    ''' and the second as the course value.
    ''' </summary>
    Public Function RegularEFA(ByVal IDTurma As Integer) As XElement
        Dim Tipo As Integer = 0
        Dim RegimeEFASec As Integer = 0

        Dim VetorTipo As List(Of Integer)

        VetorTipo = ServicoMISI.Da_Tipo_Curso_EFA(IDTurma)

        Tipo = VetorTipo(0)
        RegimeEFASec = VetorTipo(1)

        Dim Elemento As XElement = Nothing

        ' A type of 99 selects the secondary EFA branch with TipoEFA fixed at 1. Any other type
        ' goes to the basic EFAEB branch with that type as TipoEFA. Curso holds the second list
        ' item in both branches.
        If VetorTipo(0) = 99 Then
            Elemento = <EnsinoMatricula>
                           <Secundario>
                               <EFA>
                                   <TipoEFA>1</TipoEFA>
                                   <Curso><%= RegimeEFASec %></Curso>
                               </EFA>
                           </Secundario>
                       </EnsinoMatricula>
        Else
            Elemento = <EnsinoMatricula>
                           <Basico>
                               <EFAEB>
                                   <TipoEFA><%= Tipo %></TipoEFA>
                                   <Curso><%= RegimeEFASec %></Curso>
                               </EFAEB>
                           </Basico>
                       </EnsinoMatricula>
        End If
        Return Elemento
    End Function

    ''' <summary>
    ''' Wraps the given Modalidade in the secondary DL357 branch with no other data.
    ''' </summary>
    Public Function RegularDecLei357(ByVal Modalidade As Integer) As XElement
        Return <EnsinoMatricula>
                   <Secundario>
                       <DL357>
                           <Modalidade><%= Modalidade %></Modalidade>
                       </DL357>
                   </Secundario>
               </EnsinoMatricula>
    End Function

    ''' <summary>
    ''' Loads the enrolment by key. Its class gives the artistic course, and its level gives the
    ''' cycle flags.
    ''' </summary>
    Public Function RegularEBEnsinoArticuladoIntegrado(ByVal pkMatricula As Integer) As XElement

        Dim tempServiceCursoArtistico As New InovarServices.GLOBAL_.MISI.CursoArtistico
        Dim tempServiceEB As New InovarServices.EnsinoBasico.TurmaServiceNovoLayout

        Dim Matricula = New InovarDal.DALENSINOBASICO.Matricula(pkMatricula)
        Dim Curso As InovarServices.GLOBAL_.MISI.CursoArtistico.CursoArtisticoDetalhes = tempServiceCursoArtistico.GetCursoDaTurma(Matricula.Fk_Turma)
        Dim Ciclo = tempServiceEB.VerificaNivelPeloAno(Matricula.Fk_Nivel)

        ' CicloEB uses the same first-True order as RegularPIEFEB, and 0 means no flag was set.
        Dim CicloEB As Integer = 0

        If Ciclo(InovarServices.EnsinoBasico.NivelEnsino.CicloEB) = True Then
            CicloEB = 1
        ElseIf Ciclo(InovarServices.EnsinoBasico.NivelEnsino.PreparatorioEB) = True Then
            CicloEB = 2
        ElseIf Ciclo(InovarServices.EnsinoBasico.NivelEnsino.PreparatorioYEB) = True Then
            CicloEB = 3
        End If
        Dim AnoEB As Integer
        Dim conteudo As New List(Of XElement)

        ' A course code of 7 writes only Curso. Other codes add CicloEB, AnoEB and Regime before
        ' it.
        If Curso.CodCurso <> 7 Then
            conteudo.Add(<CicloEB><%= CicloEB %></CicloEB>)
            AnoEB = Matricula.Fk_Nivel - 4 ' Pré 0, 1º ano 1
            conteudo.Add(<AnoEB><%= AnoEB %></AnoEB>)
            conteudo.Add(<Regime>1</Regime>)  'frequência simples
        End If

        conteudo.Add(<Curso><%= Curso.CodCurso %></Curso>)

        ' The list is embedded as children of ArtisticoEB in the order it was filled, so Curso
        ' always comes last.
        Dim Elemento As XElement = <EnsinoMatricula>
                                       <Basico>
                                           <ArtisticoEB>
                                               <%= conteudo %>
                                           </ArtisticoEB>
                                       </Basico>
                                   </EnsinoMatricula>

        Return Elemento


    End Function

End Class
