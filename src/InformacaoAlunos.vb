' Assembles the top-level InformacaoAlunos document. It writes a header of grouping code, school
' year and moment, then the Extraccao block, then the students and, in the second overload, the
' classes. Each list merges elements generated from objects with ready-made XElements supplied by
' the caller.
Imports System.Xml.Linq

Public Class InformacaoAlunos
    Implements IExportXML

    Public Property xml As XElement

    Sub New(codAgrupamento As String,
            anoLectivo As String,
            momento As Integer,
            extracao As Extraccao,
            alunos As List(Of Aluno),
            lAlunosExtra As List(Of XElement))
        ' Inside Alunos, the elements from each Aluno's ToXML come first and the caller's extra
        ' elements follow. The query enumerates alunos, so it must not be Nothing, while a Nothing
        ' extra list adds nothing.
        xml =
<InformacaoAlunos>
    <Codigo_Agrup><%= codAgrupamento %></Codigo_Agrup>
    <AnoEscolar><%= anoLectivo %></AnoEscolar>
    <Momento><%= momento %></Momento>
    <%= extracao.ToXML() %>
    <Alunos>
        <%= From l In alunos
            Select l.ToXML() %>
        <%= lAlunosExtra %>
    </Alunos>
</InformacaoAlunos>
    End Sub

    Sub New(codAgrupamento As String,
            anoLectivo As String,
            momento As Integer,
            extracao As Extraccao,
            alunos As List(Of Aluno),
            turmas As List(Of Turma),
            lAlunosExtra As List(Of XElement),
            lTurmasExtra As List(Of XElement))
        ' Same layout as the first overload plus a Turmas section, filled the same way from turmas
        ' and lTurmasExtra.
        xml =
<InformacaoAlunos>
    <Codigo_Agrup><%= codAgrupamento %></Codigo_Agrup>
    <AnoEscolar><%= anoLectivo %></AnoEscolar>
    <Momento><%= momento %></Momento>
    <%= extracao.ToXML() %>
    <Alunos>
        <%= From l In alunos
            Select l.ToXML() %>
        <%= lAlunosExtra %>
    </Alunos>
    <Turmas>
        <%= From l In turmas
            Select l.ToXML() %>
        <%= lTurmasExtra %>
    </Turmas>
</InformacaoAlunos>
    End Sub

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
