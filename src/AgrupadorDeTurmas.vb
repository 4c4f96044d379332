Imports InovarDal.DALENSINOBASICO
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data

Public Class AgrupadorDeTurmas

  Dim mapaDeTurmasAgrupadas As New Dictionary(Of Integer, Integer)
  Dim turmasAgregadas As New List(Of MISI.Turma)
  Dim dicEquivalencias As New Dictionary(Of Integer, String)

  'Consoante exportação por Agrupamento ou Escola, esta lista de turmas deverá ou não ser agrupada aquando da 2ª passagem
  Public Sub New(turmas As List(Of MISI.Turma))

    GetDicionarioDeAgrupacoes()

    ' Ungrouped classes map to themselves, so each is also rebuilt as a new Turma and records its
    ' own name as its equivalence.
    For Each TurmasAgrupar In mapaDeTurmasAgrupadas

      Dim turmaPai = turmas.FirstOrDefault(Function(t) t.idTurma = TurmasAgrupar.Value)
      Dim turmaFilho = turmas.FirstOrDefault(Function(t) t.idTurma = TurmasAgrupar.Key)

      If turmaPai IsNot Nothing AndAlso turmaFilho IsNot Nothing Then
        Dim turmaAgregada = UnirPaiComFilho(turmaPai, turmaFilho)
        ' Keyed by the child id with the parent's name as value, so a grouped child exports under
        ' its parent's name.
        dicEquivalencias.Item(turmaFilho.idTurma) = turmaAgregada.turma
        turmas.Remove(turmaPai)
        turmas.Remove(turmaFilho)
        turmas.Add(turmaAgregada)
      End If

    Next

    Me.turmasAgregadas = turmas

  End Sub

  ' Esta função tem de ser chamada aquando da exportação para o XML do Aluno, Disciplinas(Docentes e Disciplinas) e Apoios
  Public Function GetAgregadas() As List(Of MISI.Turma)
    Return turmasAgregadas
  End Function

  ' Esta função tem de ser chamada aquando da exportação para XML da Identificacao da turma, uma vez que as turmas filho serão ignoradas
  ' e as filhas a exportar terão de mudar de nome.
  ''' <summary>
  ''' Devolve o nome da turma a exportar em função de possível agrup.
  ''' </summary>
  ''' <param name="idTurma"></param>
  ''' <param name="nomeOriginal">Para exportar tal como dizer turmas "INT". Nome original se não houver agrup</param>
  ''' <returns></returns>
  Public Function GetIDTurmaExportacao(idTurma As Integer, nomeOriginal As String) As String
    Return dicEquivalencias.Try(idTurma, nomeOriginal)
  End Function

  Private Sub GetDicionarioDeAgrupacoes()

    Dim turmasDoAno = DB.Select(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma).From(InovarDal.DALENSINOBASICO.Turma.Schema).
      Where(InovarDal.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).
      ExecuteDataSet().Tables(0).Distinct

    Dim listaAgrupamentos = DB.Select.
      From(TurmaAgrupadaParaMISI.Schema).
      Where(TurmaAgrupadaParaMISI.Columns.Fk_TurmaAgrupada).In(turmasDoAno).
      And(TurmaAgrupadaParaMISI.Columns.Regular).IsNotEqualTo(0).
      ExecuteAsCollection(Of TurmaAgrupadaParaMISICollection).GetList

    ' Self-mappings are written first so the grouping records below overwrite them; swapping the
    ' loops would lose the groupings. If a class is grouped twice, the last record wins.
    For Each turmaDoAno In turmasDoAno
      ' As turmas sem agrups também tem de constar no Dictionary. O par 1-2 e 1-1 não dá para distinguir o que "é filho" de "é pai"
      mapaDeTurmasAgrupadas(turmaDoAno) = turmaDoAno

    Next

    For Each record In listaAgrupamentos
      mapaDeTurmasAgrupadas(record.Fk_TurmaAgrupada) = record.Fk_TurmaPrincipal

    Next

  End Sub

  ''' <summary>
  ''' Changes the parent's discipline list in place; the returned Turma takes the
  ''' parent's school, name, dt and id.
  ''' </summary>
  Private Function UnirPaiComFilho(pai As MISI.Turma, filho As MISI.Turma) As MISI.Turma

    Dim turmaCombinada As MISI.Turma

    'Como sera retornado objecto combinado, concat de professores semelhantes discs. caso contrario add
    For Each disciplinaFilho In filho.Disciplinas

      Dim disciplinaPai = pai.Disciplinas.ToList.FirstOrDefault(Function(x) x.disciplina = disciplinaFilho.disciplina)

      If disciplinaPai Is Nothing Then
        'disciplinaFilho não existe em disciplinasPai
        pai.Disciplinas = pai.Disciplinas.Concat({disciplinaFilho})

      Else
        'se já existe em disciplinasPai, concat de professores nao existentes 

        Dim idProfesAUnir() As Integer = disciplinaFilho.professores.Select(Function(p) p.IDProf).Except(disciplinaPai.professores.Select(Function(p) p.IDProf)).ToArray

        ' Only child professors whose IDProf the parent discipline lacks are appended, so a shared
        ' teacher is not duplicated.
        Dim disciplinaFilhoAUnirProfessores = disciplinaFilho.professores.Where(Function(p) p.IDProf.IsIn(idProfesAUnir)).Select(Function(p) p)

        ' A Professor builds its XML when constructed and the parent's disciplines may be a deferred
        ' query, so the parent discipline is replaced by a new one with the joined teachers.
        Dim disciplinaUnida = New MISI.Professor(disciplinaPai.disciplina, disciplinaPai.professores.Concat(disciplinaFilhoAUnirProfessores).ToList)
        pai.Disciplinas = pai.Disciplinas.Select(Function(x) If(x.disciplina = disciplinaUnida.disciplina, disciplinaUnida, x)).ToList

      End If

    Next

    turmaCombinada = New MISI.Turma(pai.escola, pai.turma, pai.dt, pai.Disciplinas, pai.idTurma)

    Return turmaCombinada

  End Function

  Public Shared Function GetDicionarioDeAgrupacoes2() As Dictionary(Of Integer, Integer)

    Dim turmasDoAno = DB.Select(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma).From(InovarDal.DALENSINOBASICO.Turma.Schema).
      Where(InovarDal.DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoExportar).
      ExecuteDataSet().Tables(0).Distinct

    Dim listaAgrupamentos = DB.Select.
      From(TurmaAgrupadaParaMISI.Schema).
      Where(TurmaAgrupadaParaMISI.Columns.Fk_TurmaAgrupada).In(turmasDoAno).
      And(TurmaAgrupadaParaMISI.Columns.Regular).IsNotEqualTo(0).
      ExecuteAsCollection(Of TurmaAgrupadaParaMISICollection).GetList

    Dim dic As New Dictionary(Of Integer, Integer)
    For Each fkPai In turmasDoAno
      dic(fkPai) = fkPai
    Next

    For Each record In listaAgrupamentos
      dic(record.Fk_TurmaAgrupada) = record.Fk_TurmaPrincipal
    Next

    Return dic
  End Function

End Class
