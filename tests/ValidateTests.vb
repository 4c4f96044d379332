Public Class ValidateTests

    Private Shared Function Data(name As String) As String
        Return Path.Combine(AppContext.BaseDirectory, "data", "xsd", name)
    End Function

    <Fact>
    Public Sub AFileThatFollowsBothSchemasHasNoErrors()
        Dim r = New Validate().ValidaXSDVersao2(Data("certo.xml"), Data("estrutura.xsd"), Data("tipos.xsd"))
        Assert.Empty(r.Item2)
        Assert.Empty(r.Item1)
    End Sub

    <Fact>
    Public Sub EachErrorComesWithTheExcerptAroundItsLineMarked()
        Dim r = New Validate().ValidaXSDVersao2(Data("errado.xml"), Data("estrutura.xsd"), Data("tipos.xsd"))
        Assert.Equal(2, r.Item2.Count)
        Assert.Equal(2, r.Item1.Count)
        Assert.Contains("Escola", r.Item2(0))
        Assert.Contains("## " & "  <Escola>10037</Escola>" & " ##", r.Item1(0))
        Assert.Contains("Sexo", r.Item2(1))
        Assert.Contains("##     <Sexo>X</Sexo> ##", r.Item1(1))
        Assert.Contains("<Extraccao>", r.Item1(1))
    End Sub

End Class
