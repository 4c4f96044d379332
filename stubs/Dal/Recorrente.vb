' Stand-in for the host's generated table classes of InovarRecorrenteDAL.DAL (recurrent-education database).
Namespace InovarRecorrenteDAL.DAL

    Public Class DB
        Inherits SubSonic.DBQueries
    End Class

    ''' <summary>Physical table names.</summary>
    Public Class Tables
        Public Const Turma As String = "M_Turma"
        Public Const Matricula As String = "M_Matricula"
        Public Const LinhaMatricula As String = "M_LinhaMatricula"
        Public Const OfertaCurricular As String = "M_OfertaCurricular"
        Public Const OfertaTurno As String = "M_OfertaTurno"
        Public Const MatrizCurricular As String = "C_MatrizCurricular"
        Public Const Curso As String = "C_Curso"
        Public Const EncarregadoEducacao As String = "M_EncarregadoEducacao"
        Public Const MatriculaTransferida As String = "M_MatriculaTransferida"
        Public Const TipologiaEscolaMISI As String = "T_TipologiaEscolaMISI"
        Public Const OfertaProfessor As String = "M_OfertaProfessor"
        Public Const Classificacao As String = "M_Classificacao"
        Public Const Falta As String = "M_Falta"
        Public Const HabilitacoesRecorrente As String = "M_HabilitacoesRecorrente"
    End Class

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
            Public Const Designacao As String = "Designacao"
            Public Const Fk_Ano As String = "Fk_Ano"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const ExportarMISI As String = "ExportarMISI"
            Public Const Fk_ProfessorDirectorTurma As String = "Fk_ProfessorDirectorTurma"
        End Class

        Public Shared ReadOnly Property Pk_TurmaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_Turma)
        Public Shared ReadOnly Property DesignacaoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Designacao)
        Public Shared ReadOnly Property Fk_AnoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Ano)
        Public Shared ReadOnly Property AnoLectivoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.AnoLectivo)
        Public Shared ReadOnly Property ExportarMISIColumn As SubSonic.TableSchema.TableColumn = Col(Columns.ExportarMISI)

        Public Property Pk_Turma As Integer
        Public Property Designacao As String
        Public Property Fk_Ano As Integer
        Public Property AnoLectivo As Integer
        Public Property ExportarMISI As Boolean
        Public Property Fk_ProfessorDirectorTurma As Integer?
    End Class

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
            Public Const DataMatricula As String = "DataMatricula"
            Public Const EncarregadoEducacao As String = "EncarregadoEducacao"
            Public Const ExportarAlunoMISI As String = "ExportarAlunoMISI"
            Public Const EscalaoEIniciativas As String = "EscalaoEIniciativas"
            Public Const EscalaoAbonoFamilia As String = "EscalaoAbonoFamilia"
            Public Const TemComputador As String = "TemComputador"
            Public Const TemInternet As String = "TemInternet"
            Public Const TrabalhadorEstudante As String = "TrabalhadorEstudante"
            Public Const EscalaoAse As String = "EscalaoAse"
            Public Const Despacho50_2005 As String = "Despacho50_2005"
            Public Const AlunoComNEE As String = "AlunoComNEE"
            Public Const Fk_ContratoME As String = "Fk_ContratoME"
            Public Const ReduzTurma As String = "ReduzTurma"
        End Class

        Public Shared ReadOnly Property Pk_MatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_Matricula)
        Public Shared ReadOnly Property Fk_AlunoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Aluno)
        Public Shared ReadOnly Property DataMatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.DataMatricula)
        Public Shared ReadOnly Property EncarregadoEducacaoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.EncarregadoEducacao)
        Public Shared ReadOnly Property ExportarAlunoMISIColumn As SubSonic.TableSchema.TableColumn = Col(Columns.ExportarAlunoMISI)
        Public Shared ReadOnly Property EscalaoEIniciativasColumn As SubSonic.TableSchema.TableColumn = Col(Columns.EscalaoEIniciativas)
        Public Shared ReadOnly Property EscalaoAbonoFamiliaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.EscalaoAbonoFamilia)
        Public Shared ReadOnly Property TemComputadorColumn As SubSonic.TableSchema.TableColumn = Col(Columns.TemComputador)
        Public Shared ReadOnly Property TemInternetColumn As SubSonic.TableSchema.TableColumn = Col(Columns.TemInternet)
        Public Shared ReadOnly Property TrabalhadorEstudanteColumn As SubSonic.TableSchema.TableColumn = Col(Columns.TrabalhadorEstudante)
        Public Shared ReadOnly Property EscalaoAseColumn As SubSonic.TableSchema.TableColumn = Col(Columns.EscalaoAse)
        Public Shared ReadOnly Property Despacho50_2005Column As SubSonic.TableSchema.TableColumn = Col(Columns.Despacho50_2005)
        Public Shared ReadOnly Property AlunoComNEEColumn As SubSonic.TableSchema.TableColumn = Col(Columns.AlunoComNEE)
        Public Shared ReadOnly Property Fk_ContratoMEColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_ContratoME)
        Public Shared ReadOnly Property ReduzTurmaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.ReduzTurma)

        Public Property Pk_Matricula As Integer
        Public Property Fk_Aluno As Integer
        Public Property DataMatricula As Date
        Public Property EncarregadoEducacao As Integer?
        Public Property ExportarAlunoMISI As Boolean
        Public Property EscalaoEIniciativas As String
        Public Property EscalaoAbonoFamilia As Integer?
        Public Property TemComputador As Boolean?
        Public Property TemInternet As Boolean?
        Public Property TrabalhadorEstudante As Boolean?
        Public Property EscalaoAse As String
        Public Property Despacho50_2005 As Integer?
        Public Property AlunoComNEE As Boolean?
        Public Property Fk_ContratoME As Integer?
        Public Property ReduzTurma As Integer?
    End Class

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
            Public Const DataSituacao As String = "DataSituacao"
        End Class

        Public Shared ReadOnly Property Fk_MatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Matricula)
        Public Shared ReadOnly Property Fk_OfertaTurnoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_OfertaTurno)
        Public Shared ReadOnly Property Fk_SituacaoMatriculaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_SituacaoMatricula)
        Public Shared ReadOnly Property DataSituacaoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.DataSituacao)

        Public Property Pk_LinhaMatricula As Integer
        Public Property Fk_Matricula As Integer
        Public Property Fk_OfertaTurno As Integer
        Public Property Fk_SituacaoMatricula As Integer
        Public Property DataSituacao As Date?
    End Class

    Public Class LinhaMatriculaCollection
        Inherits SubSonic.ActiveList(Of LinhaMatricula, LinhaMatriculaCollection)
    End Class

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
            Public Const Fk_Escola As String = "Fk_Escola"
            Public Const Fk_MatrizCurricular As String = "Fk_MatrizCurricular"
        End Class

        Public Shared ReadOnly Property Pk_OfertaCurricularColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_OfertaCurricular)
        Public Shared ReadOnly Property Fk_TurmaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Turma)
        Public Shared ReadOnly Property Fk_MatrizCurricularColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_MatrizCurricular)

        Public Property Pk_OfertaCurricular As Integer
        Public Property Fk_Turma As Integer
        Public Property Fk_Escola As Integer
        Public Property Fk_MatrizCurricular As Integer
    End Class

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
            Public Const CodigoMISI As String = "CodigoMISI"
            Public Const ParametroMISI As String = "ParametroMISI"
        End Class

        Public Shared ReadOnly Property Pk_MatrizCurricularColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_MatrizCurricular)
        Public Shared ReadOnly Property Fk_CursoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Curso)
        Public Shared ReadOnly Property Fk_DisciplinaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Disciplina)
        Public Shared ReadOnly Property CodigoMISIColumn As SubSonic.TableSchema.TableColumn = Col(Columns.CodigoMISI)
        Public Shared ReadOnly Property ParametroMISIColumn As SubSonic.TableSchema.TableColumn = Col(Columns.ParametroMISI)

        Public Property Pk_MatrizCurricular As Integer
        Public Property Fk_Curso As Integer
        Public Property Fk_Disciplina As Integer?
        Public Property CodigoMISI As String
        Public Property ParametroMISI As String
    End Class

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
            Public Const Cod_Me As String = "Cod_Me"
            Public Const Codigo_Interno As String = "Codigo_Interno"
        End Class

        Public Shared ReadOnly Property Pk_CursoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_Curso)
        Public Shared ReadOnly Property Cod_MeColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Cod_Me)
        Public Shared ReadOnly Property Codigo_InternoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Codigo_Interno)

        Public Property Pk_Curso As Integer
        Public Property Cod_Me As Integer?
        Public Property Codigo_Interno As String
    End Class

    Public Class EncarregadoEducacao
        Inherits SubSonic.ActiveRecord(Of EncarregadoEducacao)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_EncarregadoEducacao As String = "Pk_EncarregadoEducacao"
            Public Const Tipo As String = "Tipo"
            Public Const Nome As String = "Nome"
            Public Const IdTipoDoc As String = "IdTipoDoc"
            Public Const DocIdent As String = "DocIdent"
            Public Const DataNascimento As String = "DataNascimento"
            Public Const Sexo As String = "Sexo"
            Public Const Nif As String = "Nif"
            Public Const Residencia As String = "Residencia"
            Public Const Fk_CodigoPostal As String = "Fk_CodigoPostal"
            Public Const Fk_Freguesia As String = "Fk_Freguesia"
            Public Const Fk_Concelho As String = "Fk_Concelho"
            Public Const Fk_Distrito As String = "Fk_Distrito"
            Public Const Telefone As String = "Telefone"
            Public Const Email As String = "Email"
            Public Const Fk_Nacionalidade As String = "Fk_Nacionalidade"
            Public Const Fk_Naturalidade As String = "Fk_Naturalidade"
            Public Const Fk_FormacaoProfissional As String = "Fk_FormacaoProfissional"
            Public Const Fk_Profissao As String = "Fk_Profissao"
            Public Const Fk_SituacaoEmprego As String = "Fk_SituacaoEmprego"
        End Class

        Public Shared ReadOnly Property Pk_EncarregadoEducacaoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Pk_EncarregadoEducacao)
        Public Shared ReadOnly Property TipoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Tipo)
        Public Shared ReadOnly Property NomeColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Nome)
        Public Shared ReadOnly Property IdTipoDocColumn As SubSonic.TableSchema.TableColumn = Col(Columns.IdTipoDoc)
        Public Shared ReadOnly Property DocIdentColumn As SubSonic.TableSchema.TableColumn = Col(Columns.DocIdent)
        Public Shared ReadOnly Property DataNascimentoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.DataNascimento)
        Public Shared ReadOnly Property SexoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Sexo)
        Public Shared ReadOnly Property NifColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Nif)
        Public Shared ReadOnly Property ResidenciaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Residencia)
        Public Shared ReadOnly Property Fk_CodigoPostalColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_CodigoPostal)
        Public Shared ReadOnly Property Fk_FreguesiaColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Freguesia)
        Public Shared ReadOnly Property Fk_ConcelhoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Concelho)
        Public Shared ReadOnly Property Fk_DistritoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Distrito)
        Public Shared ReadOnly Property TelefoneColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Telefone)
        Public Shared ReadOnly Property EmailColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Email)
        Public Shared ReadOnly Property Fk_NacionalidadeColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Nacionalidade)
        Public Shared ReadOnly Property Fk_NaturalidadeColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Naturalidade)
        Public Shared ReadOnly Property Fk_FormacaoProfissionalColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_FormacaoProfissional)
        Public Shared ReadOnly Property Fk_ProfissaoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_Profissao)
        Public Shared ReadOnly Property Fk_SituacaoEmpregoColumn As SubSonic.TableSchema.TableColumn = Col(Columns.Fk_SituacaoEmprego)

        Public Property Pk_EncarregadoEducacao As Integer
        Public Property Tipo As Integer?
        Public Property Nome As String
        Public Property IdTipoDoc As Integer?
        Public Property DocIdent As String
        Public Property DataNascimento As Date?
        Public Property Sexo As String
        Public Property Nif As String
        Public Property Residencia As String
        Public Property Fk_CodigoPostal As Integer?
        Public Property Fk_Freguesia As Integer?
        Public Property Fk_Concelho As Integer?
        Public Property Fk_Distrito As Integer?
        Public Property Telefone As String
        Public Property Email As String
        Public Property Fk_Nacionalidade As Integer?
        Public Property Fk_Naturalidade As Integer?
        Public Property Fk_FormacaoProfissional As Integer?
        Public Property Fk_Profissao As Integer?
        Public Property Fk_SituacaoEmprego As Integer?
    End Class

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

    Public Class TipologiaEscolaMISI
        Inherits SubSonic.ActiveRecord(Of TipologiaEscolaMISI)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_TipologiaEscolaMISI As String = "Pk_TipologiaEscolaMISI"
            Public Const CodigoMISI As String = "CodigoMISI"
        End Class

        Public Property Pk_TipologiaEscolaMISI As Integer
        Public Property CodigoMISI As Integer
    End Class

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
            Public Const CargaHoraria As String = "CargaHoraria"
        End Class

        Public Property Pk_OfertaProfessor As Integer
        Public Property Fk_OfertaTurno As Integer
        Public Property Fk_Professor As Integer?
        Public Property CargaHoraria As Double?
    End Class

    Public Class Classificacao
        Inherits SubSonic.ActiveRecord(Of Classificacao)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_Classificacao As String = "Pk_Classificacao"
            Public Const Fk_Matricula As String = "Fk_Matricula"
            Public Const Fk_OfertaCurricular As String = "Fk_OfertaCurricular"
            Public Const Periodo As String = "Periodo"
            Public Const Nota As String = "Nota"
            Public Const NotaFinal As String = "NotaFinal"
            Public Const NotaExame As String = "NotaExame"
            Public Const DataAvaliacao As String = "DataAvaliacao"
        End Class

        Public Property Pk_Classificacao As Integer
        Public Property Fk_Matricula As Integer
        Public Property Fk_OfertaCurricular As Integer
        Public Property Periodo As Integer
        Public Property Nota As String
        Public Property NotaFinal As String
        Public Property NotaExame As String
        Public Property DataAvaliacao As Date?
    End Class

    Public Class Falta
        Inherits SubSonic.ActiveRecord(Of Falta)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_Falta As String = "Pk_Falta"
            Public Const Fk_Matricula As String = "Fk_Matricula"
            Public Const Fk_OfertaCurricular As String = "Fk_OfertaCurricular"
            Public Const Data As String = "Data"
            Public Const Justificada As String = "Justificada"
        End Class

        Public Property Pk_Falta As Integer
        Public Property Fk_Matricula As Integer
        Public Property Fk_OfertaCurricular As Integer
        Public Property Data As Date?
        Public Property Justificada As Boolean
    End Class

    Public Class HabilitacoesRecorrente
        Inherits SubSonic.ActiveRecord(Of HabilitacoesRecorrente)

        Public Sub New()
        End Sub
        Public Sub New(key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(column As String, value As Object)
            MyBase.New(column, value)
        End Sub

        Public Class Columns
            Public Const Pk_HabilitacoesRecorrente As String = "Pk_HabilitacoesRecorrente"
            Public Const Fk_Aluno As String = "Fk_Aluno"
            Public Const DataCartaCurso As String = "DataCartaCurso"
        End Class

        Public Property Pk_HabilitacoesRecorrente As Integer
        Public Property Fk_Aluno As Integer
        Public Property DataCartaCurso As Date?

        ''' <summary>Whether the course certificate date is recorded.</summary>
        Public ReadOnly Property DataCartaCursoHasValue As Boolean
            Get
                Return DataCartaCurso.HasValue
            End Get
        End Property
    End Class

End Namespace
