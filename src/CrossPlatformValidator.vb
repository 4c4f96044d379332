' Decides, for each student enrolled up to the export date, which application holds their most
' recent enrollment. BuildStucture always reads the Acesso source. It reads the Profissional, EFA
' and Recorrente sources only when their SharedVars flags are set, and merges every result into
' one table where each row is tagged with a one-letter type. It then takes each student's
' latest-dated row and publishes the student-to-application map in SharedVars.alunosPorAplicacao,
' so AnoExportar, DataExportacao and the flags must be set before the call.
Imports InovarMais.Core

Public Class CrossPlatformValidator

    Public Shared Sub BuildStucture()

        Dim d As New Dictionary(Of Integer, InovarMais.Core.Shared.AppItem)

        ' The Acesso query starts the unified table, and later sources are merged into it, so
        ' their columns use the same names.
        Dim dtUnificado = SQL.Q(InovarMais.Core.Shared.BdItem.Acesso, "select FK_Aluno, 'A' Tipo, DataMatricula from m_turma join M_Matricula on pk_turma = FK_Turma where AnoLectivo = @AnoExportar and DataMatricula <= @DataExportacao and ExportaAlunoMISI <> 0 group by FK_Aluno, DataMatricula", SQL.Parameter("AnoExportar", SharedVars.AnoExportar), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date))

        If SharedVars.ExportProfissional Then

            Dim dtProf = SQL.Q(InovarMais.Core.Shared.BdItem.Profissional, "select FK_Aluno, 'P' Tipo, DataMatricula from M_Matricula join M_LinhaMatricula on PK_Matricula = FK_Matricula join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular join M_Turma on FK_Turma = PK_Turma where AnoLectivo = @AnoExportar  and DataMatricula <= @DataExportacao and ExportarMISI <> 0 and FK_SituacaoMatricula <> 5 and ExportarTurmaParaMISI <> 0 group by FK_Aluno, DataMatricula", SQL.Parameter("AnoExportar", SharedVars.AnoExportar), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date))

            dtUnificado.Merge(dtProf)

        End If

        If SharedVars.ExportEFA Then

            ' Unlike the other sources, this query has no AnoLectivo filter, only the date limit.
            Dim dtEFA = SQL.Q(InovarMais.Core.Shared.BdItem.EFA, "select Fk_Aluno, 'E' Tipo, Data as DataMatricula from m_matricula join M_Turma on Fk_Turma = Pk_Turma where Data <= @DataExportacao group by fk_aluno, data", SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date))

            Dim dtEFANovo As New DataTable
            dtEFANovo.Columns.Add("FK_Aluno", GetType(Integer))
            dtEFANovo.Columns.Add("Tipo", GetType(String))
            dtEFANovo.Columns.Add("DataMatricula", GetType(DateTime))
            dtEFANovo.AcceptChanges()

            ' Missing values become 0 for the student and the 1900 default for the date, so such
            ' rows sort last when the latest enrollment is chosen.
            For Each linha As DataRow In dtEFA.Rows

                dtEFANovo.Rows.Add(linha.Try("Fk_Aluno", 0), linha.Try("Tipo"), linha.Try("DataMatricula", New Date(1900, 1, 1)))

            Next

            dtUnificado.Merge(dtEFANovo)

        End If

        If SharedVars.ExportRecorrente Then

            Dim dtRecorrente = SQL.Q(InovarMais.Core.Shared.BdItem.Recorrente, "select FK_Aluno, 'R' Tipo, DataMatricula from M_Matricula join M_LinhaMatricula on PK_Matricula = FK_Matricula join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular join M_Turma on FK_Turma = PK_Turma where AnoLectivo = @AnoExportar  and DataMatricula <= @DataExportacao and ExportarMISI <> 0 and FK_SituacaoMatricula <> 5 and ExportarAlunoMISI <> 0 group by FK_Aluno, DataMatricula", SQL.Parameter("AnoExportar", SharedVars.AnoExportar), SQL.Parameter("DataExportacao", SharedVars.DataExportacao.Date))

            dtUnificado.Merge(dtRecorrente)

        End If

        Dim idsAlunos = dtUnificado.Distinct("FK_Aluno")

        For Each idAluno In idsAlunos

            Dim rs = dtUnificado.Select("FK_Aluno = " & idAluno)
            If rs.Count > 0 Then

                ' For a student with an Acesso row and a later Profissional row, descending date
                ' order puts the Profissional row first, so tipo is "P". Rows with equal dates
                ' keep their merge order, so the earlier-merged source wins.
                Dim tipo = rs.OrderByDescending(Function(x) x.Try("DataMatricula", New DateTime(1900, 1, 1))).First.Try("Tipo")

                ' A Tipo outside the four letters leaves the student out of the map.
                Select Case tipo

                    Case "A"    'Acesso

                        d(idAluno) = [Shared].AppItem.Acesso

                    Case "R"    'Recorrente

                        d(idAluno) = [Shared].AppItem.Recorrente

                    Case "E"    'EFA

                        d(idAluno) = [Shared].AppItem.EFA

                    Case "P"

                        d(idAluno) = [Shared].AppItem.Profissional

                End Select

            End If

        Next

        ' Replaces the whole shared map rather than adding to it.
        SharedVars.alunosPorAplicacao = d

    End Sub

End Class
