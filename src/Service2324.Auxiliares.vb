Partial Public Class Service2324

    ''' <summary>The enrolment number in a MISI enrolment id, as Service reads it ("2023-0042" gives 42).</summary>
    Private Shared Function DaIdMatriculaMISIStringToInteger(idMatriculaStr As String, Optional separador As String = "-") As Integer
        Return Service.DaIdMatriculaMISIStringToInteger(idMatriculaStr, separador)
    End Function

    ''' <summary>The key an enrolment's level is found by: the enrolment itself, as in the other years.</summary>
    Private Shared Function BuscaFormacaoMatricula(idMatricula As Integer) As Integer
        Return idMatricula
    End Function

    ''' <summary>The key a home-schooled student's level is found by: the IdentAluno key.</summary>
    Private Shared Function BuscaFormacaoDomestico(idAluno As Integer) As Integer
        Return idAluno
    End Function

    ''' <summary>The class key an InscricaoTurma was built for (the grouped class's key when grouped).</summary>
    Private Shared Function Obter_CodigoTurmaMISI(inscricao As MomentoXInfo2122.AlunosExportacaoMomentoX.InscricaoTurma) As Integer
        Return inscricao.pkTurma
    End Function

End Class
