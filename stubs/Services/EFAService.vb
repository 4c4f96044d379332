' Stand-in for the host's InovarServices.EducacaoFormacaoAdultos.EFAService: the adult education and training (EFA) classes and grades, read from the stand-in EFA database.
Imports System.Data.SqlClient
Imports System.Globalization
Imports InovarMais.Core.Shared

Namespace InovarServices.EducacaoFormacaoAdultos

    Public Class EFAService

        ''' <summary>
        ''' The EFA classes that run during the period [DataInicio, DataTermo] and have an
        ''' enrolment made by its end: class id -> modality id.
        ''' </summary>
        Public Function DaListaTurmasEntreDatasInicioTermo(DataInicio As Date, DataTermo As Date) As Dictionary(Of Integer, Integer)
            Dim dt = Global.InovarMais.Core.SQL.Q(BdItem.EducacaoFormacaoAdultos,
                "SELECT t.Pk_Turma, t.Fk_Modalidade FROM M_Turma t " &
                "WHERE (t.Inicio IS NULL OR t.Inicio < @Fim) AND (t.Fim IS NULL OR t.Fim >= @Inicio) " &
                "AND EXISTS (SELECT 1 FROM M_Matricula m WHERE m.Fk_Turma = t.Pk_Turma AND (m.Data IS NULL OR m.Data < @Fim)) " &
                "ORDER BY t.Pk_Turma",
                {Global.InovarMais.Core.SQL.Parameter("Inicio", DataInicio.Date), Global.InovarMais.Core.SQL.Parameter("Fim", DataTermo.Date.AddDays(1))})
            Dim turmas As New Dictionary(Of Integer, Integer)
            For Each r As DataRow In dt.Rows
                Dim id = Inteiro(r, "Pk_Turma")
                If Not turmas.ContainsKey(id) Then turmas.Add(id, Inteiro(r, "Fk_Modalidade"))
            Next
            Return turmas
        End Function

        ''' <summary>
        ''' The latest evaluation of an enrolment in the subject with that MISI code in the class, as
        ''' {date, grade}; an empty list when it has none.
        ''' </summary>
        Public Function DaAvaliacaoAlunosDisciplinaMIS(CodigoDisciplinaMISI As String, IDMatricula As Integer, IDTurma As Integer) As List(Of String)
            Dim dt = Global.InovarMais.Core.SQL.Q(BdItem.EducacaoFormacaoAdultos,
                "SELECT a.Classificacao, a.DataAvaliacao FROM M_Avaliacao a " &
                "WHERE a.Fk_Matricula = @IDMatricula AND a.Fk_Turma = @IDTurma AND a.CodigoMISI = @CodigoMISI " &
                "ORDER BY a.DataAvaliacao DESC, a.Pk_Avaliacao DESC",
                {Global.InovarMais.Core.SQL.Parameter("IDMatricula", IDMatricula), Global.InovarMais.Core.SQL.Parameter("IDTurma", IDTurma),
                 Global.InovarMais.Core.SQL.Parameter("CodigoMISI", If(CodigoDisciplinaMISI, "").Trim())})
            Dim resultado As New List(Of String)
            If dt.Rows.Count = 0 Then Return resultado
            Dim r = dt.Rows(0)
            resultado.Add(If(r.IsNull("DataAvaliacao"), "", CStr(CDate(r("DataAvaliacao")).Date)))
            resultado.Add(If(r.IsNull("Classificacao"), "", Convert.ToString(r("Classificacao"), CultureInfo.InvariantCulture)))
            Return resultado
        End Function

        Private Shared Function Inteiro(r As DataRow, coluna As String) As Integer
            If Not r.Table.Columns.Contains(coluna) OrElse r.IsNull(coluna) Then Return 0
            Return Convert.ToInt32(r(coluna), CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
