' Stand-in for the host's InovarServices.DALDTOs classes (data-transfer objects and enums): only the members src/ uses.
Namespace InovarServices.DALDTOs

    ''' <summary>
    ''' One student of the professional, recurrent, EFA or Decree-Law 357 lists, as the
    ''' Exp2122/Exp2324/Exp2425 loaders build it (75-argument positional constructor) and the
    ''' OldExport* writers read it.
    ''' </summary>
    Public Class DTODadosAlunoMISI

        ' Ids
        Public Property PK_Aluno As Integer
        Public Property PK_Matricula As Integer
        Public Property PK_Turma As Integer
        Public Property CodigoTurma_Misi As String
        Public Property Codigo_Escola As String

        ' Identification (ID_MatriculaMISI is the student number written as Aluno/@NumerAl)
        Public Property Nome_Aluno As String
        Public Property ID_MatriculaMISI As String
        Public Property Numero_Identificacao As String
        Public Property Tipo_Identificacao As Integer
        ''' <summary>Birth date as dd-mm-yyyy text, "" when unknown.</summary>
        Public Property Data_Nascimento As String
        Public Property Nacionalidade_Aluno As String
        Public Property Naturalidade_Aluno As String
        Public Property Sexo_Aluno As String

        ' Contact
        Public Property Morada_Aluno As String
        Public Property Codigo_Postal As String
        Public Property Telefone_Aluno As String
        Public Property Email_Aluno As String

        ' Father
        Public Property Tem_Pai As Boolean
        Public Property Naturalidade_Pai As String
        Public Property Nacionalidade_Pai As String
        Public Property Formacao_Pai As Integer
        Public Property Profissao_Pai As String
        Public Property Emprego_Pai As Integer

        ' Mother
        Public Property Tem_Mae As Boolean
        Public Property Naturalidade_Mae As String
        Public Property Nacionalidade_Mae As String
        Public Property Formacao_Mae As Integer
        Public Property Profissao_Mae As String
        Public Property Emprego_Mae As Integer

        ' Guardian (Codigo_EE is the MISI kinship code)
        Public Property Codigo_EE As Integer
        Public Property Naturalidade_EE As String
        Public Property Nacionalidade_EE As String
        Public Property Formacao_EE As Integer
        Public Property Profissao_EE As String
        Public Property Emprego_EE As Integer

        ' Residence codes
        Public Property Cod_DistritoResidencia As String
        Public Property Cod_ConcelhoResidencia As String
        Public Property Cod_FreguesiaResidencia As String

        ' Other information
        Public Property Subsidio_SSCGA As Integer
        Public Property Numero_SSCGA As String
        Public Property Escalao_EIniciativas As Integer
        Public Property Escalao_AbonoFamilia As Integer
        Public Property Tem_Computador As Boolean
        Public Property Tem_Internet As Boolean

        ' Enrolment
        Public Property Trabalhador_Estudante As Boolean
        Public Property Escalao_ASE As Integer
        Public Property Aluno_Deficiente As Boolean
        Public Property Despacho_502005 As Integer
        Public Property Curriculo_Alternativo As Boolean
        Public Property FK_AnoTurma As Integer
        Public Property Cod_CursoME As Integer
        Public Property Aluno_PIEF As Boolean
        Public Property aec As Boolean
        Public Property reduzTurma As Integer
        Public Property cei As Boolean

        ' Guardian's own data
        Public Property nomeEE As String
        Public Property tipoBIEE As String
        Public Property digitoControloBIEE As String
        Public Property BIEE As String
        Public Property dataNascimentoEE As Date
        Public Property sexoEE As String
        Public Property nifEE As String
        Public Property moradaEE As String
        Public Property cpCompletoEE As String
        Public Property codFreguesiaEE As String
        Public Property codConcelhoEE As String
        Public Property codDistritoEE As String
        Public Property telefoneEE As String
        Public Property emailEE As String

        ' Student's numbers
        Public Property NIF_Aluno As Integer
        Public Property SNS_Aluno As String
        Public Property NumUnicoAluno As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The positional constructor the loaders call. idAnoReferencia, observacoes and
        ''' tipoContratoME are taken but not kept: nothing in the library reads them back.
        ''' </summary>
        Public Sub New(pkAluno As Integer, pkMatricula As Integer, pkTurma As Integer, codigoTurmaMisi As String, codigoEscola As String,
                       nomeAluno As String, idMatriculaMISI As String, numeroIdentificacao As String, tipoIdentificacao As Integer, dataNascimento As String,
                       nacionalidadeAluno As String, naturalidadeAluno As String, sexoAluno As String, moradaAluno As String, codigoPostal As String,
                       telefoneAluno As String, emailAluno As String,
                       temPai As Boolean, naturalidadePai As String, nacionalidadePai As String, formacaoPai As Integer, profissaoPai As String, empregoPai As Integer,
                       temMae As Boolean, naturalidadeMae As String, nacionalidadeMae As String, formacaoMae As Integer, profissaoMae As String, empregoMae As Integer,
                       codigoEE As Integer, naturalidadeEE As String, nacionalidadeEE As String, formacaoEE As Integer, profissaoEE As String, empregoEE As Integer,
                       codDistritoResidencia As String, codConcelhoResidencia As String, codFreguesiaResidencia As String,
                       subsidioSSCGA As Integer, numeroSSCGA As String, escalaoEIniciativas As Integer, escalaoAbonoFamilia As Integer,
                       temComputador As Boolean, temInternet As Boolean, trabalhadorEstudante As Boolean, escalaoASE As Integer,
                       alunoDeficiente As Boolean, despacho502005 As Integer, curriculoAlternativo As Boolean,
                       fkAnoTurma As Integer, idAnoReferencia As Integer, codCursoME As Integer, alunoPIEF As Boolean,
                       observacoes As String, tipoContratoME As Integer, aec As Boolean, reduzTurma As Integer, cei As Boolean,
                       nomeEE As String, tipoBIEE As String, digitoControloBIEE As String, BIEE As String, dataNascimentoEE As Date,
                       sexoEE As String, nifEE As String, moradaEE As String, cpCompletoEE As String,
                       codFreguesiaEE As String, codConcelhoEE As String, codDistritoEE As String, telefoneEE As String, emailEE As String,
                       nifAluno As Integer, snsAluno As String, numUnicoAluno As String)
            Me.PK_Aluno = pkAluno
            Me.PK_Matricula = pkMatricula
            Me.PK_Turma = pkTurma
            Me.CodigoTurma_Misi = codigoTurmaMisi
            Me.Codigo_Escola = codigoEscola
            Me.Nome_Aluno = nomeAluno
            Me.ID_MatriculaMISI = idMatriculaMISI
            Me.Numero_Identificacao = numeroIdentificacao
            Me.Tipo_Identificacao = tipoIdentificacao
            Me.Data_Nascimento = dataNascimento
            Me.Nacionalidade_Aluno = nacionalidadeAluno
            Me.Naturalidade_Aluno = naturalidadeAluno
            Me.Sexo_Aluno = sexoAluno
            Me.Morada_Aluno = moradaAluno
            Me.Codigo_Postal = codigoPostal
            Me.Telefone_Aluno = telefoneAluno
            Me.Email_Aluno = emailAluno
            Me.Tem_Pai = temPai
            Me.Naturalidade_Pai = naturalidadePai
            Me.Nacionalidade_Pai = nacionalidadePai
            Me.Formacao_Pai = formacaoPai
            Me.Profissao_Pai = profissaoPai
            Me.Emprego_Pai = empregoPai
            Me.Tem_Mae = temMae
            Me.Naturalidade_Mae = naturalidadeMae
            Me.Nacionalidade_Mae = nacionalidadeMae
            Me.Formacao_Mae = formacaoMae
            Me.Profissao_Mae = profissaoMae
            Me.Emprego_Mae = empregoMae
            Me.Codigo_EE = codigoEE
            Me.Naturalidade_EE = naturalidadeEE
            Me.Nacionalidade_EE = nacionalidadeEE
            Me.Formacao_EE = formacaoEE
            Me.Profissao_EE = profissaoEE
            Me.Emprego_EE = empregoEE
            Me.Cod_DistritoResidencia = codDistritoResidencia
            Me.Cod_ConcelhoResidencia = codConcelhoResidencia
            Me.Cod_FreguesiaResidencia = codFreguesiaResidencia
            Me.Subsidio_SSCGA = subsidioSSCGA
            Me.Numero_SSCGA = numeroSSCGA
            Me.Escalao_EIniciativas = escalaoEIniciativas
            Me.Escalao_AbonoFamilia = escalaoAbonoFamilia
            Me.Tem_Computador = temComputador
            Me.Tem_Internet = temInternet
            Me.Trabalhador_Estudante = trabalhadorEstudante
            Me.Escalao_ASE = escalaoASE
            Me.Aluno_Deficiente = alunoDeficiente
            Me.Despacho_502005 = despacho502005
            Me.Curriculo_Alternativo = curriculoAlternativo
            Me.FK_AnoTurma = fkAnoTurma
            Me.Cod_CursoME = codCursoME
            Me.Aluno_PIEF = alunoPIEF
            Me.aec = aec
            Me.reduzTurma = reduzTurma
            Me.cei = cei
            Me.nomeEE = nomeEE
            Me.tipoBIEE = tipoBIEE
            Me.digitoControloBIEE = digitoControloBIEE
            Me.BIEE = BIEE
            Me.dataNascimentoEE = dataNascimentoEE
            Me.sexoEE = sexoEE
            Me.nifEE = nifEE
            Me.moradaEE = moradaEE
            Me.cpCompletoEE = cpCompletoEE
            Me.codFreguesiaEE = codFreguesiaEE
            Me.codConcelhoEE = codConcelhoEE
            Me.codDistritoEE = codDistritoEE
            Me.telefoneEE = telefoneEE
            Me.emailEE = emailEE
            Me.NIF_Aluno = nifAluno
            Me.SNS_Aluno = snsAluno
            Me.NumUnicoAluno = numUnicoAluno
        End Sub
    End Class

    ''' <summary>
    ''' One subject grade of one enrolment (professional and recurrent lists, keyed by enrolment).
    ''' The grade fields are text: "-1"/"-2" mark missing exams, "0" an empty grade.
    ''' </summary>
    Public Class DTOClassificacoesMISI
        Public Property FK_Disciplina As Integer
        Public Property FK_MatrizCurricular As Integer
        Public Property PK_GrupoOpcaoDisciplinar As Integer
        Public Property CodMISI_Disc As String
        Public Property Parametro_Disciplina As String
        Public Property Mostra_Disciplina As Boolean
        Public Property Nota_Disciplina As String
        Public Property NotaFinal_Disciplina As String
        Public Property Nota_Exame As String
        Public Property NotaExameFaseDois As String
        Public Property Externo As Boolean
        Public Property FK_Alinea As Integer
        Public Property Alinea_Disciplina As String

        ''' <summary>
        ''' Guardian kinship codes (MISI): XMLBuilder.vb reaches this unqualified through
        ''' Imports InovarServices.DALDTOs.DTOClassificacoesMISI and compares it with the
        ''' Integer code. 0 is what the loaders leave for an unknown guardian; 2 is the mother.
        ''' </summary>
        Public Enum ParentescoEncarregadoEducacao As Integer
            Não_identificado = 0
            Mãe = 2
        End Enum
    End Class

    ''' <summary>Absences of one enrolment in one subject, class and term.</summary>
    Public Class DTOFaltasMISI
        Public Property FK_Turma As Integer
        Public Property FK_MatrizCurricular As Integer
        Public Property Periodo_Lectivo As Integer
        Public Property Faltas_Justificadas As Integer
        Public Property Faltas_Injustificadas As Integer
    End Class

    ''' <summary>One class to export, with its subjects and teachers.</summary>
    Public Class DTOTurmaMISI
        Public Property PK_Turma As Integer
        Public Property Codigo_Turma As String
        Public Property CodigoEscola_MISI As String
        ''' <summary>NIF of the class director.</summary>
        Public Property NIF_DT As Integer
        Public Property Lista_Disciplinas As New List(Of DTODisciplinaProfessorTurmaMISI)
    End Class

    ''' <summary>One subject/teacher pair of a class.</summary>
    Public Class DTODisciplinaProfessorTurmaMISI
        Public Property PK_Disciplina As Integer
        Public Property CodigoDisciplina_MISI As Integer
        Public Property Parametro_Disciplina As String
        Public Property NIF_Professor As String
        Public Property Numero_Tempos As Double
        Public Property Professor_Externo As Boolean
        Public Property duracaoTempo As Integer
    End Class

    ''' <summary>Course type ("CH", "T", "A") and MISI course code of a secondary class.</summary>
    Public Class DTOCursosMisi
        Public Property TipoCurso As String
        Public Property codigoCursoMISI As String
    End Class

    ''' <summary>Situation of a secondary enrolment at a date.</summary>
    Public Class DTOSituacaoAlunoMISI
        Public Property CodigoSituacaoMISI As Integer
        Public Property DataSituacao As Date
    End Class

    Public Class DTOSUBSIDIOS
        ''' <summary>Subsidy entity of a student: 2 Social Security (NISS), 3 CGA (NCGA).</summary>
        Public Enum ESCOLHA As Integer
            NISS = 2
            NCGA = 3
        End Enum
    End Class

    ''' <summary>One subject and grade of a Decree-Law 357 enrolment.</summary>
    Public Class DTOMatriculaDecLei357Disciplina
        Public Property Codigo_MISI As String
        Public Property Parametro_MISI As String
        Public Property Nota_Avaliacao As String
    End Class

    ''' <summary>One class checked before the export; src only receives the list.</summary>
    Public Class DTOTurmasExportarMISI
    End Class

    ''' <summary>One class of an enrolment (secondary partial enrolments).</summary>
    Public Class DTOTurmasDaMatriculaMISI
        Public Property FK_Turma As Integer
        Public Property Turma_Principal As Boolean
    End Class

End Namespace
