' Stand-in for the host's generated table classes of InovarDal.DALENSINOBASICO (basic education database).
Namespace InovarDal.DALENSINOBASICO

    Public Class DB
        Inherits SubSonic.DBQueries

        ''' <summary>DB.Select() with no columns: every column (the two ParamArray overloads of the
        ''' base would otherwise both fit an empty call).</summary>
        Public Overloads Shared Function [Select]() As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(New String() {})
        End Function
    End Class

    ''' <summary>Physical table names.</summary>
    Public Class Tables
        Public Const AvaliacaoMatriculaTurma As String = "M_AvaliacaoMatriculaTurma"
        Public Const CorrespondenciaTipoDisciplinasSecundario As String = "C_CorrespondenciaTipoDisciplinasSecundario"
        Public Const Curso As String = "C_Curso"
        Public Const DisciplinaTurmaMISI As String = "M_DisciplinaTurmaMISI"
        Public Const DisciplinaTurmaMISIAluno As String = "M_DisciplinaTurmaMISIAluno"
        Public Const ExportacaoMISI As String = "M_ExportacaoMISI"
        Public Const LinhaCompCurricular As String = "M_LinhaCompCurricular"
        Public Const LinhaMatricula As String = "M_LinhaMatricula"
        Public Const LinhaMatriculaNota As String = "M_LinhaMatriculaNota"
        Public Const LinhaMatriculaNotasSecundario As String = "M_LinhaMatriculaNotasSecundario"
        Public Const Matricula As String = "M_Matricula"
        Public Const MatriculaDecLei357 As String = "M_MatriculaDecLei357"
        Public Const MatriculaFaltum As String = "M_MatriculaFalta"
        Public Const MatriculaTransferida As String = "M_MatriculaTransferida"
        Public Const MatrizCurricular As String = "C_MatrizCurricular"
        Public Const MatrizModuloVocacional As String = "C_MatrizModuloVocacional"
        Public Const OfertaCurricular As String = "M_OfertaCurricular"
        Public Const OfertaProfessor As String = "M_OfertaProfessor"
        Public Const OfertaTurno As String = "M_OfertaTurno"
        Public Const ProfessorCargaHorarium As String = "M_ProfessorCargaHoraria"
        Public Const RegistoDeEnsinoDomestico As String = "M_RegistoDeEnsinoDomestico"
        Public Const RegistoExame As String = "M_RegistoExame"
        Public Const Turma As String = "M_Turma"
        Public Const TurmaAgrupadaParaMISI As String = "M_TurmaAgrupadaParaMISI"
        Public Const DadosExtraTurma As String = "T_DadosExtraTurma"
        Public Const MatriculaDecLei357Disciplina As String = "M_MatriculaDecLei357Disciplina"
        Public Const AvaliacaoModuloVocacional As String = "M_AvaliacaoModuloVocacional"
    End Class

    ''' <summary>An enrolment of a student in a class for one school year.</summary>
    Public Class Matricula
        Inherits SubSonic.ActiveRecord(Of Matricula)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_Matricula As String = "Pk_Matricula"
            Public Const Fk_Aluno As String = "Fk_Aluno"
            Public Const Fk_Turma As String = "Fk_Turma"
            Public Const Fk_Nivel As String = "Fk_Nivel"
            Public Const Fk_SituacaoDaMatricula As String = "Fk_SituacaoDaMatricula"
            Public Const Fk_EncarregadoEducacao As String = "Fk_EncarregadoEducacao"
            Public Const DataMatricula As String = "DataMatricula"
            Public Const DataSituacaoDaMatricula As String = "DataSituacaoDaMatricula"
            Public Const ExportaAlunoMISI As String = "ExportaAlunoMISI"
            Public Const TransitaExtenso As String = "TransitaExtenso"
            Public Const EscalaoAbonoFamilia As String = "EscalaoAbonoFamilia"
            Public Const EscalaoAse As String = "EscalaoAse"
            Public Const TemComputador As String = "TemComputador"
            Public Const TemInternet As String = "TemInternet"
            Public Const TrabalhadorEstudante As String = "TrabalhadorEstudante"
            Public Const AlunoComNEE As String = "AlunoComNEE"
            Public Const ReduzTurma As String = "ReduzTurma"
            Public Const CurriculoAlternativo As String = "CurriculoAlternativo"
            Public Const Cei As String = "Cei"
            Public Const Aec As String = "Aec"
            Public Const DataConclusaoPIEF As String = "DataConclusaoPIEF"
            Public Const IDMatriculaMISI As String = "IDMatriculaMISI"
            Public Const AlunoPIEF As String = "AlunoPIEF"
            Public Const NivelPIEF As String = "NivelPIEF"
            Public Const EnsinoArtisticoIntegrado As String = "EnsinoArtisticoIntegrado"
            Public Const EnsinoArtisticoSupletivo As String = "EnsinoArtisticoSupletivo"
            Public Const AlunoComEnsinoArticulado As String = "AlunoComEnsinoArticulado"
        End Class

        ''' <summary>
        ''' Only three columns get a static TableColumn property here, each set once from Col when
        ''' the type initialises. The generated SubSonic class has one for every column.
        ''' MatriculaFaltum, MatriculaTransferida, MatrizModuloVocacional, AvaliacaoMatriculaTurma,
        ''' RegistoDeEnsinoDomestico, RegistoExame, ExportacaoMISI and TurmaAgrupadaParaMISI have
        ''' none at all.
        ''' </summary>
        Public Shared ReadOnly Property Pk_MatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_Matricula)
        Public Shared ReadOnly Property Fk_TurmaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Turma)
        Public Shared ReadOnly Property DataMatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.DataMatricula)

        ''' <summary>
        ''' These are plain auto-properties, as in every class of this file. In the generated
        ''' SubSonic class, each property gets and sets its column through GetColumnValue and
        ''' SetColumnValue.
        ''' </summary>
        Public Property Pk_Matricula As Integer
        Public Property Fk_Aluno As Integer
        Public Property Fk_Turma As Integer
        Public Property Fk_Nivel As Integer
        Public Property Fk_SituacaoDaMatricula As Integer
        Public Property Fk_EncarregadoEducacao As Integer?
        Public Property DataMatricula As Date?
        Public Property DataSituacaoDaMatricula As Date?
        Public Property ExportaAlunoMISI As Boolean
        Public Property TransitaExtenso As String
        Public Property EscalaoAbonoFamilia As Integer?
        Public Property EscalaoAse As String
        Public Property TemComputador As Boolean?
        Public Property TemInternet As Boolean?
        Public Property TrabalhadorEstudante As Boolean?
        Public Property AlunoComNEE As Boolean?
        Public Property ReduzTurma As Integer?
        Public Property CurriculoAlternativo As Boolean?
        Public Property Cei As Boolean?
        Public Property Aec As Boolean?
        Public Property DataConclusaoPIEF As Date?
        Public Property IDMatriculaMISI As String
        Public Property AlunoPIEF As Boolean?
        Public Property NivelPIEF As Integer?
        Public Property EnsinoArtisticoIntegrado As Boolean
        Public Property EnsinoArtisticoSupletivo As Boolean?
        Public Property AlunoComEnsinoArticulado As Boolean?
    End Class

    ''' <summary>A class (turma) of one school year.</summary>
    Public Class Turma
        Inherits SubSonic.ActiveRecord(Of Turma)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_Turma As String = "Pk_Turma"
            Public Const Fk_Ano As String = "Fk_Ano"
            Public Const Fk_Escola As String = "Fk_Escola"
            Public Const Designacao As String = "Designacao"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const Fk_ProfessorDirectorTurma As String = "Fk_ProfessorDirectorTurma"
        End Class

        Public Shared ReadOnly Property Pk_TurmaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_Turma)

        Public Property Pk_Turma As Integer
        Public Property Fk_Ano As Integer
        Public Property Fk_Escola As Integer
        Public Property Designacao As String
        Public Property AnoLectivo As Integer
        Public Property Fk_ProfessorDirectorTurma As Integer?
    End Class

    ''' <summary>One subject shift that an enrolment attends.</summary>
    Public Class LinhaMatricula
        Inherits SubSonic.ActiveRecord(Of LinhaMatricula)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_LinhaMatricula As String = "Pk_LinhaMatricula"
            Public Const Fk_Matricula As String = "Fk_Matricula"
            Public Const Fk_OfertaTurno As String = "Fk_OfertaTurno"
            Public Const Fk_SituacaoMatricula As String = "Fk_SituacaoMatricula"
            Public Const MelhoriaSecundario As String = "MelhoriaSecundario"
        End Class

        Public Shared ReadOnly Property Pk_LinhaMatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_LinhaMatricula)
        Public Shared ReadOnly Property Fk_MatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Matricula)
        Public Shared ReadOnly Property Fk_OfertaTurnoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_OfertaTurno)
        Public Shared ReadOnly Property Fk_SituacaoMatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_SituacaoMatricula)

        Public Property Pk_LinhaMatricula As Integer
        Public Property Fk_Matricula As Integer
        Public Property Fk_OfertaTurno As Integer
        Public Property Fk_SituacaoMatricula As Integer
        Public Property MelhoriaSecundario As Boolean?
    End Class

    ''' <summary>The term marks of one enrolment line.</summary>
    Public Class LinhaMatriculaNota
        Inherits SubSonic.ActiveRecord(Of LinhaMatriculaNota)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_LinhaMatriculaNota As String = "Pk_LinhaMatriculaNota"
            Public Const Fk_LinhaMatricula As String = "Fk_LinhaMatricula"
            Public Const Nota1P As String = "Nota1P"
            Public Const Nota2P As String = "Nota2P"
            Public Const Nota3P As String = "Nota3P"
        End Class

        Public Shared ReadOnly Property Pk_LinhaMatriculaNotaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_LinhaMatriculaNota)
        Public Shared ReadOnly Property Fk_LinhaMatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_LinhaMatricula)

        Public Property Pk_LinhaMatriculaNota As Integer
        Public Property Fk_LinhaMatricula As Integer
        Public Property Nota1P As String
        Public Property Nota2P As String
        Public Property Nota3P As String
    End Class

    ''' <summary>The secondary-education marks (internal and exam) of one marks row.</summary>
    Public Class LinhaMatriculaNotasSecundario
        Inherits SubSonic.ActiveRecord(Of LinhaMatriculaNotasSecundario)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_LinhaMatriculaNotasSecundario As String = "Pk_LinhaMatriculaNotasSecundario"
            Public Const Fk_LinhaMatriculaNotas As String = "Fk_LinhaMatriculaNotas"
            Public Const Nota_CE1_Pontos As String = "Nota_CE1_Pontos"
            Public Const Nota_CE2_Pontos As String = "Nota_CE2_Pontos"
            Public Const NotaCF As String = "NotaCF"
            Public Const Nota_Cfd As String = "Nota_Cfd"
        End Class

        Public Shared ReadOnly Property Fk_LinhaMatriculaNotasColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_LinhaMatriculaNotas)

        Public Property Pk_LinhaMatriculaNotasSecundario As Integer
        Public Property Fk_LinhaMatriculaNotas As Integer
        Public Property Nota_CE1_Pontos As Integer?
        Public Property Nota_CE2_Pontos As Integer?
        Public Property NotaCF As Double?
        Public Property Nota_Cfd As Double?
    End Class

    ''' <summary>Which secondary subject type a curricular-matrix subject corresponds to.</summary>
    Public Class CorrespondenciaTipoDisciplinasSecundario
        Inherits SubSonic.ActiveRecord(Of CorrespondenciaTipoDisciplinasSecundario)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_CorrespondenciaTipoDisciplinasSecundario As String = "Pk_CorrespondenciaTipoDisciplinasSecundario"
            Public Const Fk_MatrizCurricular As String = "Fk_MatrizCurricular"
        End Class

        Public Shared ReadOnly Property Fk_MatrizCurricularColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_MatrizCurricular)

        Public Property Pk_CorrespondenciaTipoDisciplinasSecundario As Integer
        Public Property Fk_MatrizCurricular As Integer
    End Class

    ''' <summary>An enrolment line taken as a curricular complement (not a regular subject).</summary>
    Public Class LinhaCompCurricular
        Inherits SubSonic.ActiveRecord(Of LinhaCompCurricular)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_LinhaCompCurricular As String = "Pk_LinhaCompCurricular"
            Public Const Fk_LinhaMatricula As String = "Fk_LinhaMatricula"
        End Class

        Public Shared ReadOnly Property Fk_LinhaMatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_LinhaMatricula)

        Public Property Pk_LinhaCompCurricular As Integer
        Public Property Fk_LinhaMatricula As Integer
    End Class

    ''' <summary>A subject of the curricular matrix offered to a class.</summary>
    Public Class OfertaCurricular
        Inherits SubSonic.ActiveRecord(Of OfertaCurricular)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_OfertaCurricular As String = "Pk_OfertaCurricular"
            Public Const Fk_Turma As String = "Fk_Turma"
            Public Const Fk_MatrizCurricular As String = "Fk_MatrizCurricular"
        End Class

        Public Shared ReadOnly Property Pk_OfertaCurricularColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_OfertaCurricular)
        Public Shared ReadOnly Property Fk_TurmaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Turma)
        Public Shared ReadOnly Property Fk_MatrizCurricularColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_MatrizCurricular)

        Public Property Pk_OfertaCurricular As Integer
        Public Property Fk_Turma As Integer
        Public Property Fk_MatrizCurricular As Integer
    End Class

    ''' <summary>A shift of a curricular offer.</summary>
    Public Class OfertaTurno
        Inherits SubSonic.ActiveRecord(Of OfertaTurno)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_OfertaTurno As String = "Pk_OfertaTurno"
            Public Const Fk_OfertaCurricular As String = "Fk_OfertaCurricular"
        End Class

        Public Shared ReadOnly Property Pk_OfertaTurnoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_OfertaTurno)
        Public Shared ReadOnly Property Fk_OfertaCurricularColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_OfertaCurricular)

        Public Property Pk_OfertaTurno As Integer
        Public Property Fk_OfertaCurricular As Integer
    End Class

    ''' <summary>A teacher of a shift.</summary>
    Public Class OfertaProfessor
        Inherits SubSonic.ActiveRecord(Of OfertaProfessor)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_OfertaProfessor As String = "Pk_OfertaProfessor"
            Public Const Fk_OfertaTurno As String = "Fk_OfertaTurno"
            Public Const Fk_Professor As String = "Fk_Professor"
        End Class

        Public Shared ReadOnly Property Fk_OfertaTurnoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_OfertaTurno)
        Public Shared ReadOnly Property Fk_ProfessorColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Professor)

        Public Property Pk_OfertaProfessor As Integer
        Public Property Fk_OfertaTurno As Integer
        Public Property Fk_Professor As Integer
    End Class

    ''' <summary>The teaching load (number of lessons) of a teacher in a shift.</summary>
    Public Class ProfessorCargaHorarium
        Inherits SubSonic.ActiveRecord(Of ProfessorCargaHorarium)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_ProfessorCargaHoraria As String = "Pk_ProfessorCargaHoraria"
            Public Const Fk_OfertaTurno As String = "Fk_OfertaTurno"
            Public Const Fk_Professor As String = "Fk_Professor"
            Public Const CargaHoraria As String = "CargaHoraria"
        End Class

        Public Shared ReadOnly Property Fk_OfertaTurnoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_OfertaTurno)
        Public Shared ReadOnly Property Fk_ProfessorColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Professor)

        Public Property Pk_ProfessorCargaHoraria As Integer
        Public Property Fk_OfertaTurno As Integer
        Public Property Fk_Professor As Integer
        Public Property CargaHoraria As Integer?
    End Class

    ''' <summary>The ministry (MISI) code of a subject of a class.</summary>
    Public Class DisciplinaTurmaMISI
        Inherits SubSonic.ActiveRecord(Of DisciplinaTurmaMISI)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_DisciplinaTurmaMISI As String = "Pk_DisciplinaTurmaMISI"
            Public Const Fk_Turma As String = "Fk_Turma"
            Public Const Fk_MatrizCurricular As String = "Fk_MatrizCurricular"
            Public Const Fk_Nivel As String = "Fk_Nivel"
            Public Const CodigoMISI As String = "CodigoMISI"
            Public Const ParametroDisciplinaMISI As String = "ParametroDisciplinaMISI"
            Public Const ExportarParaMISI As String = "ExportarParaMISI"
            Public Const AppItem As String = "AppItem"
        End Class

        Public Shared ReadOnly Property Pk_DisciplinaTurmaMISIColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_DisciplinaTurmaMISI)
        Public Shared ReadOnly Property Fk_TurmaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Turma)
        Public Shared ReadOnly Property Fk_MatrizCurricularColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_MatrizCurricular)
        Public Shared ReadOnly Property Fk_NivelColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Nivel)
        Public Shared ReadOnly Property AppItemColumn As SubSonic.TableSchema.TableColumn = Col(Columns.AppItem)

        Public Property Pk_DisciplinaTurmaMISI As Integer
        Public Property Fk_Turma As Integer
        Public Property Fk_MatrizCurricular As Integer
        Public Property Fk_Nivel As Integer?
        Public Property CodigoMISI As Integer?
        Public Property ParametroDisciplinaMISI As String
        Public Property ExportarParaMISI As Boolean
        ''' <summary>The application the row belongs to (InovarMais.Core.Shared.AppItem value).</summary>
        Public Property AppItem As Integer?
    End Class

    ''' <summary>A student's own MISI subject parameter, when it differs from the class's.</summary>
    Public Class DisciplinaTurmaMISIAluno
        Inherits SubSonic.ActiveRecord(Of DisciplinaTurmaMISIAluno)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_DisciplinaTurmaMISIAluno As String = "Pk_DisciplinaTurmaMISIAluno"
            Public Const Fk_DisciplinaTurmaMISI As String = "Fk_DisciplinaTurmaMISI"
            Public Const Fk_Matricula As String = "Fk_Matricula"
            Public Const ParametroDisciplina As String = "ParametroDisciplina"
        End Class

        Public Shared ReadOnly Property Fk_DisciplinaTurmaMISIColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_DisciplinaTurmaMISI)
        Public Shared ReadOnly Property Fk_MatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Matricula)

        Public Property Pk_DisciplinaTurmaMISIAluno As Integer
        Public Property Fk_DisciplinaTurmaMISI As Integer
        Public Property Fk_Matricula As Integer
        Public Property ParametroDisciplina As String
    End Class

    ''' <summary>An absence of an enrolment line (physical table M_MatriculaFalta).</summary>
    Public Class MatriculaFaltum
        Inherits SubSonic.ActiveRecord(Of MatriculaFaltum)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_MatriculaFalta As String = "Pk_MatriculaFalta"
            Public Const Fk_LinhaMatricula As String = "Fk_LinhaMatricula"
            Public Const Fk_TipoFalta As String = "Fk_TipoFalta"
            Public Const DataFalta As String = "DataFalta"
            Public Const Fk_MatrizModuloVocacional As String = "Fk_MatrizModuloVocacional"
        End Class

        Public Property Pk_MatriculaFalta As Integer
        Public Property Fk_LinhaMatricula As Integer
        Public Property Fk_TipoFalta As Integer
        Public Property DataFalta As Date
        Public Property Fk_MatrizModuloVocacional As Integer?
    End Class

    ''' <summary>An enrolment under Decree-Law 357 (completion of studies).</summary>
    Public Class MatriculaDecLei357
        Inherits SubSonic.ActiveRecord(Of MatriculaDecLei357)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_MatriculaDecLei357 As String = "Pk_MatriculaDecLei357"
            Public Const Fk_Aluno As String = "Fk_Aluno"
            Public Const Fk_Modalidade As String = "Fk_Modalidade"
            Public Const CodigoEscola As String = "CodigoEscola"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const ExportarMISI As String = "ExportarMISI"
            Public Const DataMatricula As String = "DataMatricula"
            Public Const DataFinalCurso As String = "DataFinalCurso"
            Public Const Aprovado As String = "Aprovado"
        End Class

        Public Shared ReadOnly Property DataMatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.DataMatricula)

        Public Property Pk_MatriculaDecLei357 As Integer
        Public Property Fk_Aluno As Integer
        Public Property Fk_Modalidade As Integer
        Public Property CodigoEscola As String
        Public Property AnoLectivo As Integer
        Public Property ExportarMISI As Boolean
        Public Property DataMatricula As Date?
        Public Property DataFinalCurso As Date?
        Public Property Aprovado As Boolean?

        Public ReadOnly Property DataMatriculaHasValue As Boolean
            Get
                Return DataMatricula.HasValue
            End Get
        End Property

        Public ReadOnly Property DataFinalCursoHasValue As Boolean
            Get
                Return DataFinalCurso.HasValue
            End Get
        End Property

        Public ReadOnly Property AprovadoHasValue As Boolean
            Get
                Return Aprovado.HasValue
            End Get
        End Property
    End Class

    ''' <summary>Where a transferred enrolment went.</summary>
    Public Class MatriculaTransferida
        Inherits SubSonic.ActiveRecord(Of MatriculaTransferida)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_MatriculaTransferida As String = "Pk_MatriculaTransferida"
            Public Const Fk_Matricula As String = "Fk_Matricula"
            Public Const Fk_TipologiaEscolaMISI As String = "Fk_TipologiaEscolaMISI"
            Public Const NomeEscola As String = "NomeEscola"
        End Class

        Public Property Pk_MatriculaTransferida As Integer
        Public Property Fk_Matricula As Integer
        Public Property Fk_TipologiaEscolaMISI As Integer
        Public Property NomeEscola As String
    End Class

    Public Class MatriculaTransferidaCollection
        Inherits SubSonic.ActiveList(Of MatriculaTransferida, MatriculaTransferidaCollection)
    End Class

    ''' <summary>A subject of a course's curricular matrix.</summary>
    Public Class MatrizCurricular
        Inherits SubSonic.ActiveRecord(Of MatrizCurricular)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_MatrizCurricular As String = "Pk_MatrizCurricular"
            Public Const Fk_Curso As String = "Fk_Curso"
            Public Const Fk_Disciplina As String = "Fk_Disciplina"
        End Class

        Public Shared ReadOnly Property Pk_MatrizCurricularColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_MatrizCurricular)
        Public Shared ReadOnly Property Fk_CursoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Curso)

        Public Property Pk_MatrizCurricular As Integer
        Public Property Fk_Curso As Integer
        Public Property Fk_Disciplina As Integer
    End Class

    ''' <summary>A module of a vocational-course subject.</summary>
    Public Class MatrizModuloVocacional
        Inherits SubSonic.ActiveRecord(Of MatrizModuloVocacional)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_MatrizModuloVocacional As String = "Pk_MatrizModuloVocacional"
            Public Const Fk_MatrizCurricular As String = "Fk_MatrizCurricular"
        End Class

        Public Property Pk_MatrizModuloVocacional As Integer
        Public Property Fk_MatrizCurricular As Integer
    End Class

    ''' <summary>A course (its matrix holds the subjects).</summary>
    Public Class Curso
        Inherits SubSonic.ActiveRecord(Of Curso)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_Curso As String = "Pk_Curso"
            Public Const Codigo_Interno As String = "Codigo_Interno"
            Public Const Fk_NivelEnsino As String = "Fk_NivelEnsino"
            Public Const AvaliacaoQualitativa As String = "AvaliacaoQualitativa"
        End Class

        Public Shared ReadOnly Property Pk_CursoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_Curso)

        Public Property Pk_Curso As Integer
        Public Property Codigo_Interno As Integer
        Public Property Fk_NivelEnsino As Integer
        Public Property AvaliacaoQualitativa As Boolean
    End Class

    ''' <summary>The evaluation (assessment record) of an enrolment in a class.</summary>
    Public Class AvaliacaoMatriculaTurma
        Inherits SubSonic.ActiveRecord(Of AvaliacaoMatriculaTurma)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_AvaliacaoMatriculaTurma As String = "Pk_AvaliacaoMatriculaTurma"
            Public Const Fk_Turma As String = "Fk_Turma"
            Public Const Fk_Matricula As String = "Fk_Matricula"
            Public Const Fk_AvaliacaoMatricula As String = "Fk_AvaliacaoMatricula"
        End Class

        Public Property Pk_AvaliacaoMatriculaTurma As Integer
        Public Property Fk_Turma As Integer
        Public Property Fk_Matricula As Integer
        Public Property Fk_AvaliacaoMatricula As Integer
    End Class

    ''' <summary>A home-schooling (ensino doméstico) or individual-schooling registration.</summary>
    Public Class RegistoDeEnsinoDomestico
        Inherits SubSonic.ActiveRecord(Of RegistoDeEnsinoDomestico)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_RegistoDeEnsinoDomestico As String = "Pk_RegistoDeEnsinoDomestico"
            Public Const NumeroDeProcesso As String = "NumeroDeProcesso"
            Public Const AnoLetivo As String = "AnoLetivo"
            Public Const Ano As String = "Ano"
            Public Const Tipo As String = "Tipo"
            Public Const Fk_Nivel As String = "Fk_Nivel"
            Public Const Fk_NivelInscricao As String = "Fk_NivelInscricao"
            Public Const CodigoNivel As String = "CodigoNivel"
            Public Const DataInscricao As String = "DataInscricao"
            Public Const ExportarParaMisi As String = "ExportarParaMisi"
            Public Const DeletedOn As String = "DeletedOn"
            Public Const Fk_EncarregadoDeEducacao As String = "Fk_EncarregadoDeEducacao"
            Public Const CodigoEscola As String = "CodigoEscola"
            Public Const Ase As String = "Ase"
        End Class

        Public Property Pk_RegistoDeEnsinoDomestico As Integer
        Public Property NumeroDeProcesso As Integer
        Public Property AnoLetivo As Integer
        ''' <summary>The school year (ano de escolaridade) the student is registered in.</summary>
        Public Property Ano As Integer
        ''' <summary>EnsinoDomestico or EnsinoIndividual (the name of InovarServices.EnsinoDomesticoService.TipoRegistoDomestico).</summary>
        Public Property Tipo As String
        Public Property Fk_Nivel As Integer
        Public Property Fk_NivelInscricao As Integer
        Public Property CodigoNivel As Integer
        Public Property DataInscricao As Date
        Public Property ExportarParaMisi As Boolean
        Public Property DeletedOn As Date?
        Public Property Fk_EncarregadoDeEducacao As Integer
        Public Property CodigoEscola As String
        ''' <summary>The school social support (ASE) tier, as text (e.g. "A", "B").</summary>
        Public Property Ase As String
    End Class

    Public Class RegistoDeEnsinoDomesticoCollection
        Inherits SubSonic.ActiveList(Of RegistoDeEnsinoDomestico, RegistoDeEnsinoDomesticoCollection)
    End Class

    ''' <summary>A student's national exam marks in a subject for one school year.</summary>
    Public Class RegistoExame
        Inherits SubSonic.ActiveRecord(Of RegistoExame)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_RegistoExame As String = "Pk_RegistoExame"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const Fk_Aluno As String = "Fk_Aluno"
            Public Const Fk_Disciplina As String = "Fk_Disciplina"
            Public Const Fk_Turma As String = "Fk_Turma"
            Public Const Fk_NivelEnsino As String = "Fk_NivelEnsino"
            Public Const NotaExame1Fase As String = "NotaExame1Fase"
            Public Const NotaExame2Fase As String = "NotaExame2Fase"
            Public Const AlunoExterno As String = "AlunoExterno"
        End Class

        Public Property Pk_RegistoExame As Integer
        Public Property AnoLectivo As Integer
        Public Property Fk_Aluno As Integer
        Public Property Fk_Disciplina As Integer
        ''' <summary>The class of the exam; 0 for an exam not tied to a class.</summary>
        Public Property Fk_Turma As Integer
        Public Property Fk_NivelEnsino As Integer
        ''' <summary>The first-phase mark; a negative value means no mark.</summary>
        Public Property NotaExame1Fase As Decimal?
        ''' <summary>The second-phase mark; a negative value means no mark.</summary>
        Public Property NotaExame2Fase As Decimal?
        Public Property AlunoExterno As Boolean

        Public ReadOnly Property NotaExame1FaseHasValue As Boolean
            Get
                Return NotaExame1Fase.HasValue
            End Get
        End Property

        Public ReadOnly Property NotaExame2FaseHasValue As Boolean
            Get
                Return NotaExame2Fase.HasValue
            End Get
        End Property

        ' The same keys under the names some callers use.
        Public ReadOnly Property FkAluno As Integer
            Get
                Return Fk_Aluno
            End Get
        End Property

        Public ReadOnly Property FkDisciplina As Integer
            Get
                Return Fk_Disciplina
            End Get
        End Property

        Public ReadOnly Property FkTurma As Integer
            Get
                Return Fk_Turma
            End Get
        End Property

        Public ReadOnly Property FkNivelEnsino As Integer
            Get
                Return Fk_NivelEnsino
            End Get
        End Property
    End Class

    Public Class RegistoExameCollection
        Inherits SubSonic.ActiveList(Of RegistoExame, RegistoExameCollection)
    End Class

    ''' <summary>One export to the ministry: the moment, the year and who sent it.</summary>
    Public Class ExportacaoMISI
        Inherits SubSonic.ActiveRecord(Of ExportacaoMISI)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_ExportacaoMISI As String = "Pk_ExportacaoMISI"
            Public Const Momento As String = "Momento"
            Public Const AnoLectivoInteiro As String = "AnoLectivoInteiro"
            Public Const VersaoSoftware As String = "VersaoSoftware"
            Public Const NomeResponsavel As String = "NomeResponsavel"
            Public Const EmailResponsavel As String = "EmailResponsavel"
            Public Const TelefoneResponsavel As String = "TelefoneResponsavel"
            Public Const FaxResponsavel As String = "FaxResponsavel"
            Public Const DataEnvio As String = "DataEnvio"
        End Class

        Public Property Pk_ExportacaoMISI As Integer
        Public Property Momento As Integer
        Public Property AnoLectivoInteiro As Integer
        Public Property VersaoSoftware As String
        Public Property NomeResponsavel As String
        Public Property EmailResponsavel As String
        Public Property TelefoneResponsavel As String
        Public Property FaxResponsavel As String
        Public Property DataEnvio As Date
    End Class

    Public Class ExportacaoMISICollection
        Inherits SubSonic.ActiveList(Of ExportacaoMISI, ExportacaoMISICollection)
    End Class

    ''' <summary>A class exported to the ministry as part of another (principal) class.</summary>
    Public Class TurmaAgrupadaParaMISI
        Inherits SubSonic.ActiveRecord(Of TurmaAgrupadaParaMISI)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_TurmaAgrupadaParaMISI As String = "Pk_TurmaAgrupadaParaMISI"
            Public Const Fk_TurmaPrincipal As String = "Fk_TurmaPrincipal"
            Public Const Fk_TurmaAgrupada As String = "Fk_TurmaAgrupada"
            Public Const Regular As String = "Regular"
            Public Const Profissional As String = "Profissional"
            Public Const Recorrente As String = "Recorrente"
        End Class

        Public Property Pk_TurmaAgrupadaParaMISI As Integer
        Public Property Fk_TurmaPrincipal As Integer
        Public Property Fk_TurmaAgrupada As Integer
        Public Property Regular As Boolean
        Public Property Profissional As Boolean
        Public Property Recorrente As Boolean
    End Class

    Public Class TurmaAgrupadaParaMISICollection
        Inherits SubSonic.ActiveList(Of TurmaAgrupadaParaMISI, TurmaAgrupadaParaMISICollection)
    End Class

    ' Tables that only the stand-in services read (DadosExtraTurmaService, MatriculasNovoLayoutService,
    ' Vocacional.AvaliacaoService).
    Public Class DadosExtraTurma
        Inherits SubSonic.ActiveRecord(Of DadosExtraTurma)
        ''' <summary>
        ''' DadosExtraTurma, MatriculaDecLei357Disciplina and AvaliacaoModuloVocacional have only
        ''' the implicit parameterless constructor and no Columns class. A generated SubSonic class
        ''' also has constructors that load a record by key or by a column value.
        ''' </summary>
        Public Property Pk_DadosExtraTurma As Integer
        Public Property Fk_Turma As Integer
        Public Property Chave As Integer
        Public Property Valor As String
    End Class

    Public Class MatriculaDecLei357Disciplina
        Inherits SubSonic.ActiveRecord(Of MatriculaDecLei357Disciplina)
        Public Property Pk_MatriculaDecLei357Disciplina As Integer
        Public Property Fk_MatriculaDecLei357 As Integer
        Public Property CodigoMISI As String
        Public Property ParametroMISI As String
        Public Property NotaAvaliacao As String
    End Class

    Public Class AvaliacaoModuloVocacional
        Inherits SubSonic.ActiveRecord(Of AvaliacaoModuloVocacional)
        Public Property Pk_AvaliacaoModuloVocacional As Integer
        Public Property Fk_Matricula As Integer
        Public Property Fk_Turma As Integer
        Public Property Fk_MatrizCurricular As Integer
        Public Property Fk_MatrizModuloVocacional As Integer
        Public Property Modulo As String
        Public Property Nota As String
        Public Property DataAvaliacao As Date
    End Class

End Namespace
