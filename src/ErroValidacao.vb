' Codes for validation failures. Members 0 to 19 carry no Description, so the member name is the
' only text for them, while members 20 to 23 carry a Portuguese message in their Description
' attribute.
Imports System.ComponentModel

Public Enum ErroValidacao As Integer

    ''' <summary>
    ''' Members from 0 to 19 each name one personal or parental data field.
    ''' </summary>
    Nome = 0
    Sexo = 1
    DataNascimento = 2
    TipoIdentificacao = 3
    NumeroIdentificacao = 4
    NumeroSGASS = 5
    Nacionalidade = 6
    Naturalidade = 7
    Freguesia = 8
    NacionalidadeMae = 9
    NaturalidadeMae = 10
    FormacaoAcademicaMae = 11
    ProfissaoMae = 12
    SituacaoEmpregoMae = 13
    NacionalidadePai = 14
    NaturalidadePai = 15
    FormacaoAcademicaPai = 16
    ProfissaoPai = 17
    SituacaoEmpregoPai = 18
    DocenteSemNIF = 19

    ''' <summary>
    ''' From 20 on, each member has its own message text.
    ''' </summary>
    <Description("Turma sem configurações de sumário")>
    TurmaSemConfiguracaoSumarios = 20
    <Description("Número errado de minutos por tempo letivo. Valores válidos (45, 50, 60).")>
    TurmaComNumMinutosErrosPorTempo = 21
    <Description("Disciplina(s) sem código(s) MISI")>
    DisciplinaSemCodigosMISI = 22
    <Description("Disciplina(s) sem professor(es)")>
    TurmaSemProfessorDisciplina = 23

End Enum
