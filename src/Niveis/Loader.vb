' Builds, for one school year, the list of student enrolment levels (INivel objects) used by a
' MISI export, one public aggregator per export variant. Each aggregator calls a fixed sequence of
' private or public level readers and concatenates their results, so the call order is also the
' order of items in the returned list. Most readers start from queryBase, add a level or course
' filter plus the school-year filter, and turn each row into a typed level object keyed by
' Pk_Matricula. The home and individual schooling readers instead read registration records and
' resolve each process number to a student identity key. The readers also use DataExportacao,
' AnoExportar and nifJalteza, which are not declared in this class and must hold their values
' before any call.
Imports DB = InovarDal
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.SQL
Imports InovarMais.Core.[Shared]
Imports ExportacaoMISI.SharedVars

Namespace Niveis
''' <summary>
''' Holds no fields, so instances share no state and readers can be called in any order; each call
''' goes back to the database.
''' </summary>
Public Class Loader

  ''' <summary>
  ''' Concatenates every reader's output for the year in the order listed. It uses GetDomesticoEB,
  ''' which filters neither by level nor by registration type, so home and individual schooling
  ''' records at any level end up in one DomesticoEB group.
  ''' </summary>
  Public Function GetAllNivelData(ano As Integer) As List(Of INivel)
    Dim result As New List(Of INivel)

    result.AddRange(GetPreEscolar(ano))
    result.AddRange(GetRegularEB(ano))
    result.AddRange(GetArtisticoEB(ano))
    result.AddRange(GetRecorrenteEB(ano))
    result.AddRange(GetCEFEB(ano))
    result.AddRange(GetEFAEB(ano))
    result.AddRange(GetPIEFEB(ano))
    result.AddRange(GetVocacionalEB(ano))
    result.AddRange(GetDomesticoEB(ano))
    result.AddRange(GetRegularCH(ano))
    result.AddRange(GetArtistico(ano))
    result.AddRange(GetProfissional(ano))
    result.AddRange(GetCEF(ano))
    result.AddRange(GetRecorrente(ano))
    result.AddRange(GetEFA(ano))
    result.AddRange(GetVocacional(ano))
    result.AddRange(GetDL357(ano))
    result.AddRange(GetCET(ano))

    Return result
  End Function


  ''' <summary>
  ''' Returns only the home and individual schooling levels: basic education home, basic individual,
  ''' secondary home, then secondary individual.
  ''' </summary>
  Public Function GetAllNivelDomesticoIndividual1920(ano As Integer) As List(Of INivel)

    Dim result As New List(Of INivel)

    result.AddRange(GetDomesticoEB1920(ano))
    result.AddRange(GetIndividualEB1920(ano))
    result.AddRange(GetDomesticoES1920(ano))
    result.AddRange(GetIndividualES1920(ano))

    Return result
  End Function


  ''' <summary>
  ''' Produces exactly the same sequence as GetAllNivelDomesticoIndividual1920, since it calls the
  ''' same four 1920 readers.
  ''' </summary>
  Public Function GetAllNivelDomesticoIndividual2122(ano As Integer) As List(Of INivel)

    Dim result As New List(Of INivel)

    result.AddRange(GetDomesticoEB1920(ano))
    result.AddRange(GetIndividualEB1920(ano))
    result.AddRange(GetDomesticoES1920(ano))
    result.AddRange(GetIndividualES1920(ano))

    Return result
  End Function




  ''' <summary>
  ''' Identical to the 2122 and 1920 variants; the year-specific name does not change which readers
  ''' run.
  ''' </summary>
  Public Function GetAllNivelDomesticoIndividual2425(ano As Integer) As List(Of INivel)

    Dim result As New List(Of INivel)

    result.AddRange(GetDomesticoEB1920(ano))
    result.AddRange(GetIndividualEB1920(ano))
    result.AddRange(GetDomesticoES1920(ano))
    result.AddRange(GetIndividualES1920(ano))

    Return result
  End Function


  ''' <summary>
  ''' Same sequence as GetAllNivelData, except that basic education home schooling comes from the
  ''' split 1920 readers. It also appends the secondary home and individual lists at the end.
  ''' </summary>
  Public Function GetAllNivelData1920(ano As Integer) As List(Of INivel)
    Dim result As New List(Of INivel)

    result.AddRange(GetPreEscolar(ano))
    result.AddRange(GetRegularEB(ano))
    result.AddRange(GetArtisticoEB(ano))
    result.AddRange(GetRecorrenteEB(ano))
    result.AddRange(GetCEFEB(ano))
    result.AddRange(GetEFAEB(ano))
    result.AddRange(GetPIEFEB(ano))
    result.AddRange(GetVocacionalEB(ano))
    ' Home (EnsinoDomestico) and individual (EnsinoIndividual) registrations at levels other than
    ' 14–16 are read separately here, so each becomes its own INivel type.
    result.AddRange(GetDomesticoEB1920(ano))
    result.AddRange(GetIndividualEB1920(ano))
    result.AddRange(GetRegularCH(ano))
    result.AddRange(GetArtistico(ano))
    result.AddRange(GetProfissional(ano))
    result.AddRange(GetCEF(ano))
    result.AddRange(GetRecorrente(ano))
    result.AddRange(GetEFA(ano))
    result.AddRange(GetVocacional(ano))
    result.AddRange(GetDL357(ano))
    result.AddRange(GetCET(ano))
    ' Secondary (levels 14–16) home and individual registrations go last, after the vocational and
    ' post-secondary groups.
    result.AddRange(GetDomesticoES1920(ano))
    result.AddRange(GetIndividualES1920(ano))
    Return result
  End Function

  ''' <summary>
  ''' Same as GetAllNivelData1920 but without the GetEFAEB, GetEFA and GetCET calls; the relative
  ''' order of the rest is unchanged.
  ''' </summary>
  Public Function GetAllNivelData2122(ano As Integer) As List(Of INivel)
    Dim result As New List(Of INivel)

    result.AddRange(GetPreEscolar(ano))
    result.AddRange(GetRegularEB(ano))
    result.AddRange(GetArtisticoEB(ano))
    result.AddRange(GetRecorrenteEB(ano))
    result.AddRange(GetCEFEB(ano))
    result.AddRange(GetPIEFEB(ano))
    result.AddRange(GetVocacionalEB(ano))
    result.AddRange(GetDomesticoEB1920(ano))
    result.AddRange(GetIndividualEB1920(ano))
    result.AddRange(GetRegularCH(ano))
    result.AddRange(GetArtistico(ano))
    result.AddRange(GetProfissional(ano))
    result.AddRange(GetCEF(ano))
    result.AddRange(GetRecorrente(ano))
    result.AddRange(GetVocacional(ano))
    result.AddRange(GetDL357(ano))
    result.AddRange(GetDomesticoES1920(ano))
    result.AddRange(GetIndividualES1920(ano))
    Return result
  End Function

  ''' <summary>
  ''' Produces the same reader sequence as GetAllNivelData2122.
  ''' </summary>
  Public Function GetAllNivelData2425(ano As Integer) As List(Of INivel)
    Dim result As New List(Of INivel)

    result.AddRange(GetPreEscolar(ano))
    result.AddRange(GetRegularEB(ano))
    result.AddRange(GetArtisticoEB(ano))
    result.AddRange(GetRecorrenteEB(ano))
    result.AddRange(GetCEFEB(ano))
    result.AddRange(GetPIEFEB(ano))
    result.AddRange(GetVocacionalEB(ano))
    result.AddRange(GetDomesticoEB1920(ano))
    result.AddRange(GetIndividualEB1920(ano))
    result.AddRange(GetRegularCH(ano))
    result.AddRange(GetArtistico(ano))
    result.AddRange(GetProfissional(ano))
    result.AddRange(GetCEF(ano))
    result.AddRange(GetRecorrente(ano))
    result.AddRange(GetVocacional(ano))
    result.AddRange(GetDL357(ano))
    result.AddRange(GetDomesticoES1920(ano))
    result.AddRange(GetIndividualES1920(ano))
    Return result
  End Function

  ''' <summary>
  ''' Starts a SubSonic select over Turma joined to Matricula. Callers append their own Where/And
  ''' clauses, or render it with BuildSqlStatement and concatenate raw SQL after it.
  ''' </summary>
  Private Function queryBase(Optional columns As String() = Nothing) As SubSonic.SqlQuery

    ' By default only the enrolment key and the level are selected, which is all that
    ' GetPreEscolar and GetVocacionalEB read back.
    Dim cols As String() = {DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel}

    ' A supplied column array replaces the defaults rather than extending them, so callers that
    ' still need Pk_Matricula or Fk_Nivel must list them again.
    If columns IsNot Nothing Then
      cols = columns
    End If

    ' The inner join keeps only enrolments that have a class, and it exposes Turma.AnoLectivo for
    ' the year filter used by every caller.
    Return DB.DALENSINOBASICO.DB.Select(cols).From(DB.DALENSINOBASICO.Turma.Schema).InnerJoin(DB.DALENSINOBASICO.Matricula.Fk_TurmaColumn, DB.DALENSINOBASICO.Turma.Pk_TurmaColumn)

  End Function


  ''' <summary>
  ''' Reads pre-school enrolments for the year; only the enrolment key is kept, with no cycle or
  ''' year detail.
  ''' </summary>
  Private Function GetPreEscolar(ano As Integer) As IEnumerable(Of INivel)
    Dim result As New List(Of PreEscolar)
    ' Levels 1 to 4 form the pre-school range here. A row whose Pk_Matricula cannot be read yields
    ' an object with key 0 through the Try default.
    Dim dt = queryBase().Where(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel).In(1, 2, 3, 4).And(DB.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(ano).ExecuteDataSet.Tables(0)
    For Each dr As DataRow In dt.Rows
      result.Add(New PreEscolar(dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))
    Next
    Return result
  End Function

  ''' <summary>
  ''' Reads regular basic-education enrolments (levels 5–13) and derives the cycle and school year
  ''' from the level number.
  ''' </summary>
  Private Function GetRegularEB(ano As Integer) As IEnumerable(Of INivel)
    Dim result As New List(Of RegularEB)
    ' The SQL is assembled as text so it can test AlunoPIEF and EnsinoArtisticoIntegrado for both
    ' 0 and NULL. This keeps PIEF students and integrated-arts students out of the regular list;
    ' GetPIEFEB and GetArtisticoEB read those students instead.
    Dim sql = queryBase().BuildSqlStatement + " WHERE " +
                             DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel + " IN (5, 6, 7, 8, 9, 10, 11, 12, 13) " +
                             " AND " + DB.DALENSINOBASICO.Turma.Columns.AnoLectivo + " = @ano " +
                             " AND (" + DB.DALENSINOBASICO.Matricula.Columns.AlunoPIEF + " = 0 OR " + DB.DALENSINOBASICO.Matricula.Columns.AlunoPIEF + " IS NULL) " +
                             " AND (" + DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoIntegrado + " = 0 OR " + DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoIntegrado + " IS NULL) "

    ' When nifJalteza is set, the statement is rebuilt with joins down to C_Curso. Artistic
    ' students are then excluded by course code instead of by the EnsinoArtisticoIntegrado flag.
    If nifJalteza Then

      ' The artistic course IDs are spliced into the SQL as a comma-separated list for the NOT IN
      ' clause.
      Dim listaArtisticos = (New InovarServices.Cursos.Curso).ListaCursosArtisticos().Select(Function(x) x.ID).ToList()

      sql = queryBase().BuildSqlStatement + " JOIN M_OfertaCurricular OC ON Pk_Turma = OC.Fk_Turma " +
                             " JOIN C_MatrizCurricular ON Fk_MatrizCurricular = Pk_MatrizCurricular " +
                             " JOIN C_Curso ON Fk_Curso = Pk_Curso " +
                             " WHERE " +
                             DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel + " IN (5, 6, 7, 8, 9, 10, 11, 12, 13) " +
                             " AND " + DB.DALENSINOBASICO.Turma.Columns.AnoLectivo + " = @ano " +
                             " AND (" + DB.DALENSINOBASICO.Matricula.Columns.AlunoPIEF + " = 0 OR " + DB.DALENSINOBASICO.Matricula.Columns.AlunoPIEF + " IS NULL) " +
                             " AND Codigo_Interno not in (" + listaArtisticos.ToCsv + ")"

    End If


    ' Only the year is passed as a parameter (@ano); the level list and course codes are literal
    ' text in the statement.
    Dim dt = Q(BdItem.DbIniciarMatriculas, sql, Parameter("ano", ano))
    For Each dr As DataRow In dt.Rows
      Dim Fk_Nivel = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)

      Dim Ciclo As CicloEB

      ' Levels 5–8 map to cycle 1, 9–10 to cycle 2 and 11–13 to cycle 3; the query guarantees one
      ' of these cases. For example, Fk_Nivel 10 gives ciclo2.
      Select Case Fk_Nivel
        Case 5, 6, 7, 8
          Ciclo = CicloEB.ciclo1
        Case 9, 10
          Ciclo = CicloEB.ciclo2
        Case 11, 12, 13
          Ciclo = CicloEB.ciclo3
      End Select

      ' The school year is the level minus 4: Fk_Nivel 5 gives year 1 and Fk_Nivel 13 gives year
      ' 9.
      result.Add(New RegularEB(Ciclo, Fk_Nivel - 4, dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))
    Next
    Return result
  End Function

  ''' <summary>
  ''' Reads basic-education enrolments in artistic courses and resolves for each the MISI course
  ''' code, the cycle, the year and the regime (integrated, supplementary or articulated).
  ''' </summary>
  Private Function GetArtisticoEB(ano As Integer) As IEnumerable(Of INivel)
    Dim result As New List(Of ArtisticoEB)
    ' The catalogue of artistic courses is fetched for AnoExportar, not for the ano argument, so
    ' the two must refer to the same year for codes to match.
    Dim cursos = (New InovarServices.GLOBAL_.MISI.CursoArtistico()).GetCursos(AnoExportar)
    ' Fk_Turma and the three regime flags are selected as well, because the loop needs them to
    ' look up the course and work out the regime.
    Dim sql = queryBase({DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
                         DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel,
                         DB.DALENSINOBASICO.Matricula.Columns.Fk_Turma,
                         DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoIntegrado,
                         DB.DALENSINOBASICO.Matricula.Columns.AlunoComEnsinoArticulado,
                         DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoSupletivo}).BuildSqlStatement + " WHERE " +
                             DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel + " IN (5, 6, 7, 8, 9, 10, 11, 12, 13) " +
                             " AND " + DB.DALENSINOBASICO.Turma.Columns.AnoLectivo + " = @ano " +
                             " AND (ISNULL(" + DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoIntegrado & ", 0) = 1 OR ISNULL(" & DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoSupletivo & ", 0) = 1)"

    ' With nifJalteza, selection is by joined course code (IN the artistic list) rather than by
    ' the integrated/supplementary flags, and PIEF students are excluded.
    If nifJalteza Then

      Dim listaArtisticos = (New InovarServices.Cursos.Curso).ListaCursosArtisticos().Select(Function(x) x.ID).ToList()

      ' Fk_Turma is qualified with its table because the joined M_OfertaCurricular also has an
      ' Fk_Turma column, and an unqualified name would be ambiguous.
      sql = queryBase({DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
                      DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel,
                      DB.DALENSINOBASICO.Matricula.Fk_TurmaColumn.QualifiedName,
                      DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoIntegrado,
                      DB.DALENSINOBASICO.Matricula.Columns.AlunoComEnsinoArticulado,
                      DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoSupletivo}).BuildSqlStatement + " JOIN M_OfertaCurricular OC ON Pk_Turma = OC.Fk_Turma " +
                             " JOIN C_MatrizCurricular ON Fk_MatrizCurricular = Pk_MatrizCurricular " +
                             " JOIN C_Curso ON Fk_Curso = Pk_Curso " +
                             " WHERE " +
                             DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel + " IN (5, 6, 7, 8, 9, 10, 11, 12, 13) " +
                             " AND " + DB.DALENSINOBASICO.Turma.Columns.AnoLectivo + " = @ano " +
                             " AND (" + DB.DALENSINOBASICO.Matricula.Columns.AlunoPIEF + " = 0 OR " + DB.DALENSINOBASICO.Matricula.Columns.AlunoPIEF + " IS NULL) " +
                             " AND Codigo_Interno in (" + listaArtisticos.ToCsv + ")"

    End If

    ' The row set differs only in which SQL variant was chosen above; the column names read below
    ' are the same in both.
    Dim dt = Q(BdItem.DbIniciarMatriculas, sql, Parameter("ano", ano))

    For Each dr As DataRow In dt.Rows
      Dim Fk_Nivel = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
      Dim Fk_Turma = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Turma, 0)
      ' Loads the class's artistic course mapping record by Fk_Turma, one database read per row.
      Dim crsArtistico As New DB.DALMISI.CursosArtisticos_CodigoMISI(DB.DALMISI.CursosArtisticos_CodigoMISI.Columns.Fk_Turma, Fk_Turma)

      ' Only enrolments whose mapped CodCurso appears in the catalogue for AnoExportar produce an
      ' item; the rest are skipped without error.
      Dim curso As InovarServices.GLOBAL_.MISI.CursoArtistico.CursoArtisticoDetalhes = cursos.Find(Function(x) x.CodCurso = crsArtistico.CodCurso)

      If curso IsNot Nothing Then

        Dim EnsinoArtisticoIntegrado As Boolean = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoIntegrado, False)
        Dim EnsinoArtisticoSupletivo = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoSupletivo, False)
        Dim articulado = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.AlunoComEnsinoArticulado, False)
        ' The later checks override the earlier ones, so articulated wins over supplementary,
        ' which wins over integrated. For example, integrated=True with articulated=True yields
        ' RegimeArticulado.
        Dim regimeAluno As Regime = Regime.NaoAplicável
        If EnsinoArtisticoIntegrado Then
          regimeAluno = Regime.RegimeIntegrado
        End If
        If EnsinoArtisticoSupletivo Then
          regimeAluno = Regime.RegimeSupletivo
        End If
        If articulado Then
          regimeAluno = Regime.RegimeArticulado
        End If

        ' Course code 7 always reports no regime, whatever flags are set on the enrolment.
        If curso.CodCurso = 7 Then
          regimeAluno = Regime.NaoAplicável
        End If

        Dim Ciclo As CicloEB

        Select Case Fk_Nivel
          Case 5, 6, 7, 8
            Ciclo = CicloEB.ciclo1
          Case 9, 10
            Ciclo = CicloEB.ciclo2
          Case 11, 12, 13
            Ciclo = CicloEB.ciclo3
        End Select

        ' The cycle and year follow the same rule as GetRegularEB: Fk_Nivel 11 gives ciclo3, year
        ' 7.
        result.Add(New ArtisticoEB(Ciclo, Fk_Nivel - 4, regimeAluno, curso.CodCurso, dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))
      End If
    Next


    Return result
  End Function


  Private Function GetRecorrenteEB(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of INivel)

    Return result
  End Function

  ''' <summary>
  ''' Reads basic-education CEF enrolments (levels 18–23) with their course and converts each course
  ''' to its MISI code.
  ''' </summary>
  Private Function GetCEFEB(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of CEFEB)

    ' The three extra joins walk Turma to OfertaCurricular, then MatrizCurricular, then Curso, so
    ' each enrolment row carries its Pk_Curso.
    Dim dt = queryBase({DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
                         DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel,
                         DB.DALENSINOBASICO.Curso.Columns.Pk_Curso}) _
                         .InnerJoin(DB.DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn, DB.DALENSINOBASICO.Turma.Pk_TurmaColumn) _
                         .InnerJoin(DB.DALENSINOBASICO.MatrizCurricular.Pk_MatrizCurricularColumn, DB.DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn) _
                         .InnerJoin(DB.DALENSINOBASICO.Curso.Pk_CursoColumn, DB.DALENSINOBASICO.MatrizCurricular.Fk_CursoColumn) _
                         .Where(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel).In(18, 19, 20, 21, 22, 23) _
                         .And(DB.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(ano).ExecuteDataSet.Tables(0)

    ' The MISI mappings for all distinct courses are loaded in one IN query instead of one query
    ' per row.
    Dim cursos = DataTables.Distinct(dt, DB.DALENSINOBASICO.Curso.Columns.Pk_Curso)
    Dim cursosMISI = (New DB.DALMISI.CursosCEF_CodigoMISICollection).Where(DB.DALMISI.CursosCEF_CodigoMISI.Columns.Fk_Curso, SubSonic.Comparison.In, cursos).Load().GetList()

    For Each dr As DataRow In dt.Rows
      Dim Fk_Nivel = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
      Dim Fk_Curso = dr.Try(DB.DALENSINOBASICO.Curso.Columns.Pk_Curso, 0)
      ' A course with no mapping row leaves cursoMISI as Nothing.
      Dim cursoMISI = cursosMISI.Find(Function(x) x.Fk_Curso = Fk_Curso)

      Dim Tipo As TipoCursoCEFEB

      ' Levels 18–20 map to tipo1, 21–22 to tipo2 and 23 to tipo3; for example, Fk_Nivel 22 gives
      ' tipo2.
      Select Case Fk_Nivel
        Case 18, 19, 20
          Tipo = TipoCursoCEFEB.tipo1
        Case 21, 22
          Tipo = TipoCursoCEFEB.tipo2
        Case 23
          Tipo = TipoCursoCEFEB.tipo3
      End Select

      ' Unlike the cycle-based readers, no year is passed; the CEF type and the MISI course code
      ' identify the level.
      result.Add(New CEFEB(Tipo, cursoMISI.CodigoCursoMISI, dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))

    Next

    Return result
  End Function

  Private Function GetEFAEB(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of INivel)

    Return result
  End Function


  ''' <summary>
  ''' Reads PIEF students for the year; the cycle comes from the NivelPIEF column rather than from
  ''' Fk_Nivel.
  ''' </summary>
  Private Function GetPIEFEB(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of PIEFEB)


    ' Selection uses only AlunoPIEF <> 0, so a PIEF student is found whatever their Fk_Nivel.
    Dim dt = queryBase({DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, DB.DALENSINOBASICO.Matricula.Columns.NivelPIEF}).Where(DB.DALENSINOBASICO.Matricula.Columns.AlunoPIEF).IsNotEqualTo(0).And(DB.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(ano).ExecuteDataSet.Tables(0)

    For Each dr As DataRow In dt.Rows
      Dim NivelPIEF = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.NivelPIEF, 0)

      Dim Ciclo As CicloEB

      ' NivelPIEF is read on the same 5–13 scale as Fk_Nivel. Any other value, including the Try
      ' default of 0, matches no case and leaves Ciclo at the enum's default value.
      Select Case NivelPIEF
        Case 5, 6, 7, 8
          Ciclo = CicloEB.ciclo1
        Case 9, 10
          Ciclo = CicloEB.ciclo2
        Case 11, 12, 13
          Ciclo = CicloEB.ciclo3
      End Select

      ' Only the cycle is recorded; unlike RegularEB, no school year is derived.
      result.Add(New PIEFEB(Ciclo, dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))
    Next

    Return result
  End Function

  ''' <summary>
  ''' Reads basic-education vocational enrolments (levels 48–56) and derives the cycle, course
  ''' length and course year from the level number alone.
  ''' </summary>
  Private Function GetVocacionalEB(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of VocacionalEB)
    Dim dt = queryBase().Where(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel).In(48, 49, 50, 51, 52, 53, 54, 55, 56) _
                         .And(DB.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(ano).ExecuteDataSet.Tables(0)


    For Each dr As DataRow In dt.Rows
      Dim Fk_Nivel = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
      Dim Ciclo As CicloEB

      ' Levels 48, 50 and 51 are cycle 2; every other level in the filtered range (49, 52–56)
      ' falls to Case Else and is cycle 3.
      Select Case Fk_Nivel
        Case 48, 50, 51
          Ciclo = CicloEB.ciclo2
        Case Else
          Ciclo = CicloEB.ciclo3
      End Select

      ' Course length is Dois except for levels 48 and 49; for example, 48 gives cycle 2 with
      ' length Um, and 49 gives cycle 3 with length Um.
      Dim duracao As DuracaoCursoVoc = DuracaoCursoVoc.Dois
      If Fk_Nivel.IsIn({48, 49}) Then
        duracao = DuracaoCursoVoc.Um
      End If

      ' The course year is Dois only for levels 51, 53 and 55. So 51 is cycle 2, length Dois, year
      ' Dois, and 52 is cycle 3, length Dois, year Um.
      Dim anos As AnosCursoVoc = AnosCursoVoc.Um
      If Fk_Nivel.IsIn({51, 53, 55}) Then
        anos = AnosCursoVoc.Dois
      End If

      result.Add(New VocacionalEB(Ciclo, duracao, anos, dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))
    Next

    Return result
  End Function

  ''' <summary>
  ''' Reads home-schooling registrations for the year and turns each into a DomesticoEB keyed by the
  ''' student identity key rather than by an enrolment key.
  ''' </summary>
  Public Function GetDomesticoEB(ano As Integer) As IEnumerable(Of INivel)
    Dim result As New List(Of DomesticoEB)

    ' A registration counts only if it belongs to the year, was registered on or before
    ' DataExportacao, is flagged for MISI export and has no DeletedOn value. Neither level nor
    ' registration type is filtered.
    Dim lstr = DB.DALENSINOBASICO.DB.Select().From(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Schema) _
        .Where(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(ano) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DataInscricao).IsLessThanOrEqualTo(DataExportacao) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull() _
        .ExecuteAsCollection(Of DB.DALENSINOBASICO.RegistoDeEnsinoDomesticoCollection)().GetList()

    ' The distinct process numbers feed a single IN query against the identity table instead of
    ' one lookup per registration.
    Dim n_proc = Lists.Distinct(lstr, DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)
    Dim dt = DB.DALIDENT.DB.Select(DB.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, DB.DALIDENT.IdentAluno.Columns.NumeroProcesso).From(DB.DALIDENT.IdentAluno.Schema) _
                                              .Where(DB.DALIDENT.IdentAluno.Columns.NumeroProcesso).In(n_proc) _
                                              .ExecuteDataSet.Tables(0)

    For Each rd In lstr
      ' Each registration's process number must match at least one IdentAluno row, because First
      ' throws when the DataTable.Select finds none. With duplicates, the first match wins.
      Dim Fk_Aluno = dt.Select(DB.DALIDENT.IdentAluno.Columns.NumeroProcesso & " = " & rd.NumeroDeProcesso).First.Try(DB.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, 0)

      ' Ciclo starts at ciclo1, so a level outside 5–13 (for example a secondary level) still gets
      ' cycle 1.
      Dim Ciclo = CicloEB.ciclo1

      Select Case rd.Fk_Nivel
        Case 5, 6, 7, 8
          Ciclo = CicloEB.ciclo1
        Case 9, 10
          Ciclo = CicloEB.ciclo2
        Case 11, 12, 13
          Ciclo = CicloEB.ciclo3
      End Select

      ' The year is again level minus 4, so a registration at level 15 would produce year 11 with
      ' cycle 1.
      result.Add(New DomesticoEB(Ciclo, rd.Fk_Nivel - 4, Fk_Aluno))

    Next

    Return result
  End Function

  ''' <summary>
  ''' Reads scientific-humanistic secondary enrolments (years 14–16). Each is assigned a MISI course
  ''' code, taken from the student's active secondary record when one exists and otherwise from the
  ''' enrolment's course.
  ''' </summary>
  Private Function GetRegularCH(ano As Integer) As IEnumerable(Of INivel)
    Dim result As New List(Of RegularCH)
    Dim codsCH = InovarServices.EnsinoSecundario.CodigosCursoSecundario.CodigosCientificoHumanisticos()
    codsCH.Add(9128) 'Acrescentar os cursos novos (plastica, guitarra, piano, visao e comunicação)

    ' In Macau deployments the qualitative-assessment internal codes count as
    ' scientific-humanistic too.
    If InovarServices.MacauService.IsMacau Then
      codsCH.AddRange(InovarServices.MacauService.GetCodigosInternosAvaliacaoQualitativa())
    End If

    ' First collects every distinct student enrolled this year in a class of year 14, 15 or 16, to
    ' bound the record query below.
    Dim fkAlunos = DataTables.Distinct(DB.DALENSINOBASICO.DB.Select(DB.DALENSINOBASICO.Matricula.Columns.Fk_Aluno) _
                                              .From(DB.DALENSINOBASICO.Turma.Schema) _
                                              .InnerJoin(DB.DALENSINOBASICO.Matricula.Fk_TurmaColumn, DB.DALENSINOBASICO.Turma.Pk_TurmaColumn) _
                                              .Where(DB.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(ano) _
                                              .And(DB.DALENSINOBASICO.Turma.Columns.Fk_Ano).In(14, 15, 16).ExecuteDataSet.Tables(0),
                                              DB.DALENSINOBASICO.Matricula.Columns.Fk_Aluno)

    Dim s = DB.DALIDENT.DB.Select(DB.DALIDENT.HabilitacoesSecundario.Columns.Fk_Aluno, _
                                             DB.DALIDENT.HabilitacoesSecundario.Columns.CodigoInternoCurso) _
             .From(DB.DALIDENT.HabilitacoesSecundario.Schema) _
             .Where(DB.DALIDENT.HabilitacoesSecundario.Columns.Fk_Aluno).In(fkAlunos) _
             .And(DB.DALIDENT.HabilitacoesSecundario.Columns.Activo).IsNotEqualTo(0) _
             .And(DB.DALIDENT.HabilitacoesSecundario.Columns.CodigoInternoCurso).In(codsCH).BuildSqlStatement

    ' The active records with one of the accepted codes are ordered by student and then by the
    ' ModifiedOn column, which fixes which row is seen last for each student.
    Dim dt1 = DB.DALIDENT.DB.Select(DB.DALIDENT.HabilitacoesSecundario.Columns.Fk_Aluno, _
                                             DB.DALIDENT.HabilitacoesSecundario.Columns.CodigoInternoCurso) _
             .From(DB.DALIDENT.HabilitacoesSecundario.Schema) _
             .Where(DB.DALIDENT.HabilitacoesSecundario.Columns.Fk_Aluno).In(fkAlunos) _
             .And(DB.DALIDENT.HabilitacoesSecundario.Columns.Activo).IsNotEqualTo(0) _
             .And(DB.DALIDENT.HabilitacoesSecundario.Columns.CodigoInternoCurso).In(codsCH) _
             .OrderAsc(DB.DALIDENT.HabilitacoesSecundario.Columns.Fk_Aluno, DB.DALIDENT.Habilitacao1CicloSecundario.Columns.ModifiedOn).ExecuteDataSet.Tables(0)

    ' Maps student key to course code; rows without a student key (Try default 0) are ignored.
    Dim dd As New Dictionary(Of Integer, Integer)
    For Each r As DataRow In dt1.Rows
      Dim Fk_Aluno = r.Try(DB.DALIDENT.HabilitacoesSecundario.Columns.Fk_Aluno, 0)
      Dim CodigoInternoCurso = r.Try(DB.DALIDENT.HabilitacoesSecundario.Columns.CodigoInternoCurso, 0)
      ' Assignment overwrites earlier entries, so with several active records the last one in the
      ' ordering above is kept.
      If Fk_Aluno <> 0 Then dd(Fk_Aluno) = CodigoInternoCurso
    Next

    ' The enrolment query filters by class year and by course internal code in the accepted list,
    ' joining through to Curso to get Codigo_Interno.
    Dim dt = queryBase({DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
                                   DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel,
                                   DB.DALENSINOBASICO.Curso.Columns.Codigo_Interno,
                                  DB.DALENSINOBASICO.Matricula.Columns.Fk_Aluno}).InnerJoin(DB.DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn, DB.DALENSINOBASICO.Turma.Pk_TurmaColumn) _
                   .InnerJoin(DB.DALENSINOBASICO.MatrizCurricular.Pk_MatrizCurricularColumn, DB.DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn) _
                 .InnerJoin(DB.DALENSINOBASICO.Curso.Pk_CursoColumn, DB.DALENSINOBASICO.MatrizCurricular.Fk_CursoColumn) _
                 .Where(DB.DALENSINOBASICO.Turma.Columns.Fk_Ano).In(14, 15, 16) _
                 .And(DB.DALENSINOBASICO.Curso.Columns.Codigo_Interno).In(codsCH) _
                 .And(DB.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(ano).ExecuteDataSet.Tables(0)


    For Each dr As DataRow In dt.Rows
      Dim fkAluno = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
      Dim fkNivel = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
      Dim codInterno = dr.Try(DB.DALENSINOBASICO.Curso.Columns.Codigo_Interno, 0)
      ' The code from the student's record takes precedence over the class's course code. For
      ' example, a class course 200 with a record of 614 gives GetCodCursoSecundario(614) = 2
      ' instead of 1.
      If dd.ContainsKey(fkAluno) Then
        result.Add(New RegularCH(fkNivel - 4, GetCodCursoSecundario(dd(fkAluno)), dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))
      Else
        result.Add(New RegularCH(fkNivel - 4, GetCodCursoSecundario(codInterno), dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))
      End If
    Next

    Return result
  End Function


  ''' <summary>
  ''' Reads secondary enrolments in artistic courses and assigns each a MISI course code, or a
  ''' stored variant, and a regime.
  ''' </summary>
  Private Function GetArtistico(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of Artistico)

    ' Accepted codes merge the service's articulated/supplementary artistic list with the
    ' secondary artistic and common artistic code lists.
    Dim listaArtisticos = (New InovarServices.Cursos.Curso).ListaCursosArtisticosArticuladosSupletivos().Select(Function(x) x.ID).ToList()

    listaArtisticos.AddRange(InovarServices.EnsinoSecundario.CodigosCursoSecundario.CodigosArtisticos)
    listaArtisticos.AddRange(InovarServices.EnsinoSecundario.CodigosCursoSecundario.CodigosArtisticosComuns)

    Dim dt = queryBase({DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
                                   DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel,
                                   DB.DALENSINOBASICO.Curso.Columns.Codigo_Interno,
                                    DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoSupletivo,
                                    DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoIntegrado,
                                    DB.DALENSINOBASICO.Matricula.Columns.Fk_Aluno}).InnerJoin(DB.DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn, DB.DALENSINOBASICO.Turma.Pk_TurmaColumn) _
                 .InnerJoin(DB.DALENSINOBASICO.MatrizCurricular.Pk_MatrizCurricularColumn, DB.DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn) _
                 .InnerJoin(DB.DALENSINOBASICO.Curso.Pk_CursoColumn, DB.DALENSINOBASICO.MatrizCurricular.Fk_CursoColumn) _
                 .Where(DB.DALENSINOBASICO.Turma.Columns.Fk_Ano).In(14, 15, 16) _
                 .And(DB.DALENSINOBASICO.Curso.Columns.Codigo_Interno).In(listaArtisticos) _
                 .And(DB.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(ano).ExecuteDataSet.Tables(0)

    ' With no students there is nothing to report, and the return avoids building an IN query over
    ' an empty list.
    Dim alnIDs = DataTables.Distinct(dt, DB.DALENSINOBASICO.Matricula.Columns.Fk_Aluno)
    If Not alnIDs.Any Then

      Return result

    End If


    ' All secondary records for the found students are loaded once; activity is checked later in
    ' memory.
    Dim h_cursos = (New DB.DALIDENT.HabilitacoesSecundarioCollection).Where(DB.DALIDENT.HabilitacoesSecundario.Columns.Fk_Aluno, SubSonic.Comparison.In, alnIDs).Load

    For Each dr As DataRow In dt.Rows
      Dim Fk_Aluno As Integer = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Aluno, 0)
      Dim Fk_Nivel = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
      Dim codInt = dr.Try(DB.DALENSINOBASICO.Curso.Columns.Codigo_Interno, 0)
      Dim varianteHabSec As Integer = 0
      ' Only the first active record per student is looked at. It replaces the class's course code
      ' only if its code is also in the accepted artistic list.
      Dim habSecCod = h_cursos.FirstOrDefault(Function(x) x.Fk_Aluno = Fk_Aluno AndAlso x.Activo)
      If habSecCod IsNot Nothing AndAlso listaArtisticos.Contains(habSecCod.CodigoInternoCurso) Then
        codInt = habSecCod.CodigoInternoCurso
        ' For codes 345 and 644 the record's Variante is reported directly in place of the mapped
        ' course code. A Variante of 0 falls back to the mapping.
        If codInt.IsIn({345, 644}) Then
          varianteHabSec = habSecCod.Variante
        End If

      End If
      ' Supplementary overrides integrated when both flags are set; articulated is not considered
      ' at this level.
      Dim regimeAluno As Regime = Regime.NaoAplicável
      Dim EnsinoArtisticoIntegrado = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoIntegrado, False)
      Dim EnsinoArtisticoSupletivo = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.EnsinoArtisticoSupletivo, False)
      If EnsinoArtisticoIntegrado Then
        regimeAluno = Regime.RegimeIntegrado
      End If
      If EnsinoArtisticoSupletivo Then
        regimeAluno = Regime.RegimeSupletivo
      End If
      ' Code 343 always reports no regime, and the check uses the code after any override from the
      ' student's record.
      If codInt = 343 Then
        regimeAluno = Regime.NaoAplicável
      End If

      ' Example: codInt 642 with no variant gives GetCodCursoArtistico(642) = 20. A code absent
      ' from that mapping yields 0.
      If varianteHabSec = 0 Then
        result.Add(New Artistico(Fk_Nivel - 4, GetCodCursoArtistico(codInt), regimeAluno, dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))
      Else
        result.Add(New Artistico(Fk_Nivel - 4, varianteHabSec, regimeAluno, dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))
      End If
    Next

    Return result
  End Function
  Private Function GetProfissional(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of INivel)

    Return result
  End Function

  ''' <summary>
  ''' Reads secondary CEF enrolments (levels 42–45 and 47) and, like GetCEFEB, joins to the course
  ''' and looks up its MISI code in one batch.
  ''' </summary>
  Private Function GetCEF(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of CEF)


    Dim dt = queryBase({DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula,
                         DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel,
                         DB.DALENSINOBASICO.Curso.Columns.Pk_Curso}) _
                         .InnerJoin(DB.DALENSINOBASICO.OfertaCurricular.Fk_TurmaColumn, DB.DALENSINOBASICO.Turma.Pk_TurmaColumn) _
                         .InnerJoin(DB.DALENSINOBASICO.MatrizCurricular.Pk_MatrizCurricularColumn, DB.DALENSINOBASICO.OfertaCurricular.Fk_MatrizCurricularColumn) _
                         .InnerJoin(DB.DALENSINOBASICO.Curso.Pk_CursoColumn, DB.DALENSINOBASICO.MatrizCurricular.Fk_CursoColumn) _
                         .Where(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel).In(42, 43, 44, 45, 47) _
                         .And(DB.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(ano).ExecuteDataSet.Tables(0)
    Dim cursos = DataTables.Distinct(dt, DB.DALENSINOBASICO.Curso.Columns.Pk_Curso)
    Dim cursosMISI = (New DB.DALMISI.CursosCEF_CodigoMISICollection).Where(DB.DALMISI.CursosCEF_CodigoMISI.Columns.Fk_Curso, SubSonic.Comparison.In, cursos).Load().GetList()

    For Each dr As DataRow In dt.Rows
      Dim Fk_Nivel = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
      Dim Fk_Curso = dr.Try(DB.DALENSINOBASICO.Curso.Columns.Pk_Curso, 0)
      Dim cursoMISI = cursosMISI.Find(Function(x) x.Fk_Curso = Fk_Curso)

      Dim Tipo As TipoCEFSecundario

      ' Levels 42 and 43 map to tipo5, 44 to tipo6, 45 to the complementary-training type and 47
      ' to tipo4.
      Select Case Fk_Nivel
        Case 42, 43
          Tipo = TipoCEFSecundario.tipo5
        Case 44
          Tipo = TipoCEFSecundario.tipo6
        Case 45
          Tipo = TipoCEFSecundario.formComplementar
        Case 47
          Tipo = TipoCEFSecundario.tipo4
      End Select

      ' As in GetCEFEB, the MISI code comes from the batch-loaded mapping for the row's Pk_Curso.
      result.Add(New CEF(Tipo, cursoMISI.CodigoCursoMISI, dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))

    Next

    Return result
  End Function

  Private Function GetRecorrente(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of INivel)

    Return result
  End Function

  Private Function GetEFA(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of INivel)

    Return result
  End Function


  ''' <summary>
  ''' Reads secondary vocational enrolments (levels 57–62), resolving the training area from a
  ''' per-class MISI mapping and the length and year from the level.
  ''' </summary>
  Private Function GetVocacional(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of Vocacional)

    Dim dt = queryBase({DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel, DB.DALENSINOBASICO.Turma.Columns.Pk_Turma}) _
      .Where(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel).In(57, 58, 59, 60, 61, 62) _
      .And(DB.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(ano).ExecuteDataSet.Tables(0)
    ' Mappings are keyed by class, so the distinct class keys drive one batch query.
    Dim ids = DataTables.Distinct(dt, DB.DALENSINOBASICO.Turma.Columns.Pk_Turma)
    Dim cursosMISI = (New DB.DALMISI.CursosVoc_CodigoMISICollection).Where(DB.DALMISI.CursosVoc_CodigoMISI.Columns.Fk_Turma, SubSonic.Comparison.In, ids).Load() _
      .GetList()
    For Each dr As DataRow In dt.Rows
      Dim fkNivel = dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Fk_Nivel, 0)
      Dim fkTurma = dr.Try(DB.DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)
      Dim cursoVoc = cursosMISI.Find(Function(x) x.Fk_Turma = fkTurma)
      ' A class with no mapping row is reported with area c999. Otherwise the stored integer is
      ' cast straight to the enum without range checking.
      Dim areaFormacao As AreaDeFormacaoVocSecundario = AreaDeFormacaoVocSecundario.c999
      If cursoVoc IsNot Nothing Then
        areaFormacao = CType(cursoVoc.AreaFormacao, AreaDeFormacaoVocSecundario)
      End If
      ' Level 57 is a one-year course and all others are two-year courses; only level 59 is in the
      ' course's second year. So 58 gives Dois/Um and 59 gives Dois/Dois.
      Dim duracao As DuracaoCursoVoc = DuracaoCursoVoc.Dois
      If fkNivel = 57 Then
        duracao = DuracaoCursoVoc.Um
      End If

      Dim anos As AnosCursoVoc = AnosCursoVoc.Um
      If fkNivel = 59 Then
        anos = AnosCursoVoc.Dois
      End If

      result.Add(New Vocacional(duracao, anos, areaFormacao, dr.Try(DB.DALENSINOBASICO.Matricula.Columns.Pk_Matricula, 0)))
    Next

    Return result
  End Function

  Private Function GetDL357(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of INivel)

    Return result
  End Function

  Private Function GetCET(ano As Integer) As IEnumerable(Of INivel)

    Dim result As New List(Of INivel)

    Return result
  End Function


  ''' <summary>
  ''' Maps internal secondary course codes onto the MISI codes 1, 2, 5 and 6. Several internal codes
  ''' share each result (200, 278, 613, 635, 697 and 9128 all give 1), and any unlisted code gives
  ''' 0.
  ''' </summary>
  Friend Shared Function GetCodCursoSecundario(cod As Integer) As Integer
    Select Case cod
      Case 200, 278, 613, 635, 697
        Return 1
      Case 201, 279, 614, 636, 698
        Return 2
      Case 202, 280, 615, 637, 699
        Return 6
      Case 203, 281, 616, 638, 700
        Return 5
      Case 9128
        Return 1
      Case Else
        Return 0
    End Select
  End Function

  ''' <summary>
  ''' Maps internal artistic course codes onto MISI codes; unlisted codes give 0. For example, 341,
  ''' 640, 486, 487 and 647 all give 22.
  ''' </summary>
  Private Function GetCodCursoArtistico(cod As Integer) As Integer
    Select Case cod
      Case 340, 639
        Return 21
      Case 341, 640
        Return 22
      Case 342, 641
        Return 23
      Case 343, 642
        Return 20
      Case 344, 643, 682
        Return 10
      Case 345, 644, 681
        Return 9
      Case 346, 645, 683
        Return 3
      Case 347, 646, 684
        Return 1
      Case 486, 487, 647
        Return 22
      Case Else
        Return 0
    End Select
  End Function

#Region " Niveis 19-20"
  ''' <summary>Lista todos os Alunos da Ensino Basico em Regime Domestico</summary>
  Public Function GetDomesticoEB1920(ano As Integer) As IEnumerable(Of INivel)
    ' Same registration and identity resolution as GetDomesticoEB, restricted to non-secondary
    ' levels and to the EnsinoDomestico registration type.
    Dim result As New List(Of DomesticoEB)

    ' The type is matched against the enum member's name as text, so the stored Tipo values must
    ' equal that name exactly.
    Dim lstr = DB.DALENSINOBASICO.DB.Select().From(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Schema) _
        .Where(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(ano) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DataInscricao).IsLessThanOrEqualTo(DataExportacao) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull() _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.Fk_Nivel).NotIn(14, 15, 16) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.Tipo).IsEqualTo(InovarServices.EnsinoDomesticoService.TipoRegistoDomestico.EnsinoDomestico.ToString) _
        .ExecuteAsCollection(Of DB.DALENSINOBASICO.RegistoDeEnsinoDomesticoCollection)().GetList()

    Dim n_proc = Lists.Distinct(lstr, DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)
    Dim dt = DB.DALIDENT.DB.Select(DB.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, DB.DALIDENT.IdentAluno.Columns.NumeroProcesso).From(DB.DALIDENT.IdentAluno.Schema) _
                                              .Where(DB.DALIDENT.IdentAluno.Columns.NumeroProcesso).In(n_proc) _
                                              .ExecuteDataSet.Tables(0)

    For Each rd In lstr
      ' As in GetDomesticoEB, every process number must have a matching identity row or First
      ' throws.
      Dim Fk_Aluno = dt.Select(DB.DALIDENT.IdentAluno.Columns.NumeroProcesso & " = " & rd.NumeroDeProcesso).First.Try(DB.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, 0)

      Dim Ciclo = CicloEB.ciclo1

      Select Case rd.Fk_Nivel
        Case 5, 6, 7, 8
          Ciclo = CicloEB.ciclo1
        Case 9, 10
          Ciclo = CicloEB.ciclo2
        Case 11, 12, 13
          Ciclo = CicloEB.ciclo3
      End Select

      result.Add(New DomesticoEB(Ciclo, rd.Fk_Nivel - 4, Fk_Aluno))

    Next

    Return result
  End Function
  ''' <summary>Lista todos os Alunos em Regime Individual - EB</summary>
  Public Function GetIndividualEB1920(ano As Integer) As IEnumerable(Of INivel)
    ' Mirror of GetDomesticoEB1920 that selects EnsinoIndividual registrations and builds
    ' IndividualEB items with the same cycle and year rule.
    Dim result As New List(Of IndividualEB)

    ' The filters match GetDomesticoEB1920 except for the Tipo value, so each basic-education
    ' registration lands in exactly one of the two lists.
    Dim lstr = DB.DALENSINOBASICO.DB.Select().From(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Schema) _
        .Where(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(ano) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DataInscricao).IsLessThanOrEqualTo(DataExportacao) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull() _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.Fk_Nivel).NotIn(14, 15, 16) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.Tipo).IsEqualTo(InovarServices.EnsinoDomesticoService.TipoRegistoDomestico.EnsinoIndividual.ToString) _
        .ExecuteAsCollection(Of DB.DALENSINOBASICO.RegistoDeEnsinoDomesticoCollection)().GetList()

    Dim n_proc = Lists.Distinct(lstr, DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)
    Dim dt = DB.DALIDENT.DB.Select(DB.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, DB.DALIDENT.IdentAluno.Columns.NumeroProcesso).From(DB.DALIDENT.IdentAluno.Schema) _
                 .Where(DB.DALIDENT.IdentAluno.Columns.NumeroProcesso).In(n_proc) _
                 .ExecuteDataSet.Tables(0)

    For Each rd In lstr
      Dim Fk_Aluno = dt.Select(DB.DALIDENT.IdentAluno.Columns.NumeroProcesso & " = " & rd.NumeroDeProcesso).First.Try(DB.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, 0)

      Dim Ciclo = CicloEB.ciclo1

      Select Case rd.Fk_Nivel
        Case 5, 6, 7, 8
          Ciclo = CicloEB.ciclo1
        Case 9, 10
          Ciclo = CicloEB.ciclo2
        Case 11, 12, 13
          Ciclo = CicloEB.ciclo3
      End Select

      result.Add(New IndividualEB(Ciclo, rd.Fk_Nivel - 4, Fk_Aluno))

    Next

    Return result
  End Function
  ''' <summary>Lista todos os Alunos do Ensino Secundario em Regime Domestico</summary>
  Public Function GetDomesticoES1920(ano As Integer) As IEnumerable(Of INivel)
    ' Reads secondary (levels 14–16) home-schooling registrations; items carry only the year and
    ' the student identity key, with no cycle.
    Dim result As New List(Of Domestico)

    ' In(14, 15, 16) is the complement of the NotIn used by the basic-education readers, so no
    ' registration is reported by both.
    Dim lstr = DB.DALENSINOBASICO.DB.Select().From(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Schema) _
        .Where(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(ano) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DataInscricao).IsLessThanOrEqualTo(DataExportacao) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull() _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.Fk_Nivel).In(14, 15, 16) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.Tipo).IsEqualTo(InovarServices.EnsinoDomesticoService.TipoRegistoDomestico.EnsinoDomestico.ToString) _
        .ExecuteAsCollection(Of DB.DALENSINOBASICO.RegistoDeEnsinoDomesticoCollection)().GetList()

    Dim n_proc = Lists.Distinct(lstr, DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)
    Dim dt = DB.DALIDENT.DB.Select(DB.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, DB.DALIDENT.IdentAluno.Columns.NumeroProcesso).From(DB.DALIDENT.IdentAluno.Schema) _
                 .Where(DB.DALIDENT.IdentAluno.Columns.NumeroProcesso).In(n_proc) _
                 .ExecuteDataSet.Tables(0)

    For Each rd In lstr
      Dim Fk_Aluno = dt.Select(DB.DALIDENT.IdentAluno.Columns.NumeroProcesso & " = " & rd.NumeroDeProcesso).First.Try(DB.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, 0)

      ' The year is level minus 4, giving 10, 11 or 12 for levels 14, 15 and 16.
      result.Add(New Domestico(rd.Fk_Nivel - 4, Fk_Aluno))

    Next

    Return result
  End Function

  ''' <summary>
  ''' Secondary counterpart for individual registrations: the same filters as GetDomesticoES1920
  ''' with Tipo set to EnsinoIndividual, producing Individual items.
  ''' </summary>
  Public Function GetIndividualES1920(ano As Integer) As IEnumerable(Of INivel)
    Dim result As New List(Of Individual)

    ' Together with the three readers above, this covers both registration types over the basic
    ' and secondary level ranges.
    Dim lstr = DB.DALENSINOBASICO.DB.Select().From(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Schema) _
        .Where(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.AnoLetivo).IsEqualTo(ano) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DataInscricao).IsLessThanOrEqualTo(DataExportacao) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.ExportarParaMisi).IsNotEqualTo(0) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.DeletedOn).IsNull() _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.Fk_Nivel).In(14, 15, 16) _
        .And(DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.Tipo).IsEqualTo(InovarServices.EnsinoDomesticoService.TipoRegistoDomestico.EnsinoIndividual.ToString) _
        .ExecuteAsCollection(Of DB.DALENSINOBASICO.RegistoDeEnsinoDomesticoCollection)().GetList()

    Dim n_proc = Lists.Distinct(lstr, DB.DALENSINOBASICO.RegistoDeEnsinoDomestico.Columns.NumeroDeProcesso)
    Dim dt = DB.DALIDENT.DB.Select(DB.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, DB.DALIDENT.IdentAluno.Columns.NumeroProcesso).From(DB.DALIDENT.IdentAluno.Schema) _
                 .Where(DB.DALIDENT.IdentAluno.Columns.NumeroProcesso).In(n_proc) _
                 .ExecuteDataSet.Tables(0)

    For Each rd In lstr
      Dim Fk_Aluno = dt.Select(DB.DALIDENT.IdentAluno.Columns.NumeroProcesso & " = " & rd.NumeroDeProcesso).First.Try(DB.DALIDENT.IdentAluno.Columns.Pk_IdentAluno, 0)

      ' Level 16 becomes year 12; the identity key comes from the first IdentAluno row matching
      ' the process number.
      result.Add(New Individual(rd.Fk_Nivel - 4, Fk_Aluno))

    Next

    Return result
  End Function

#End Region


End Class
End Namespace
