' Builds the XML pieces for a student's evaluation and contact data. Classificacoes makes one
' element per discipline entry, AvaliacoesDesc groups several of them under a TipoAval, and
' Contacto wraps a residence element with phone and email. Each builder composes its element in
' the constructor and ToXML returns it. Optional values are dropped when empty, so missing data
' gives no empty elements. ClassificacaoExameEFinal only carries two grade strings.
Imports InovarMais.Core.Extensions.Collections

Public Class AvaliacoesDesc
  Implements IExportXML

  Public Property xml As XElement

  Public Sub New(tipoAval As String, lClassificacoes As List(Of Classificacoes), momento As Integer)

    ' An empty type or an empty list leaves xml as Nothing, and a parent XElement then omits this
    ' evaluation entirely.
    If tipoAval = "" Or lClassificacoes.Count = 0 Then
      Me.xml = Nothing
    Else

      ' Each Classificacoes element follows TipoAval, in list order.
      Dim novoXml As New XElement("AvaliacaoDesc",
                                  New XElement("TipoAval", tipoAval),
                                  lClassificacoes.Select(Function(l) l.ToXML))
      Me.xml = novoXml

    End If
  End Sub

  Public Function ToXML() As XElement Implements IExportXML.ToXML

    Return Me.xml

  End Function

End Class

Public Class ClassificacaoExameEFinal

  Public Property NotaExame As String
  Public Property NotaFinal As String

End Class

Public Class Classificacoes
  Implements IExportXML

  Public Property xml As XElement

  Public Sub New(disciplina As String, parametro As String, modulo As String, classificacao As String, averbamento As String, grau As String, faltasJ As Integer, faltasI As Integer)

    ' Absence counts are capped at 300; for example faltasJ = 412 is written as 300, while smaller
    ' values pass unchanged.
    If faltasJ > 300 Then faltasJ = 300
    If faltasI > 300 Then faltasI = 300

    Dim mConteudo As New List(Of XElement)

    ' With VB's = operator a Nothing string equals "", so a missing parametro also gives a plain
    ' Disciplina element without the attribute.
    If parametro = "" Then
      mConteudo.Add(New XElement("Disciplina", disciplina))
    Else
      mConteudo.Add(New XElement("Disciplina", New XAttribute("Parametro", parametro), disciplina))
    End If

    If Not modulo = "" Then
      mConteudo.Add(New XElement("Modulo", modulo))
    End If

    mConteudo.Add(New XElement("Classificacao", classificacao))

    If Not averbamento = "" Then
      mConteudo.Add(New XElement("Averbamento", averbamento))
    End If

    ' Grau is skipped for "" and "0"; Classificacao and both absence counts are always written,
    ' even when classificacao is empty.
    If Not grau.IsIn({"", "0"}) Then
      mConteudo.Add(New XElement("Grau", grau))
    End If

    mConteudo.Add(New XElement("FaltasJustificadas", faltasJ))
    mConteudo.Add(New XElement("FaltasInjustificadas", faltasI))

    Dim c As New XElement("Classificacoes", mConteudo)
    Me.xml = c

  End Sub

  Public Function ToXML() As XElement Implements IExportXML.ToXML
    Return Me.xml
  End Function
End Class

Public Class Contacto
  Implements IExportXML

  Public Property xml As XElement

  Public Sub New(residencia As Residencia, telefone As String, email As String)

    If True Then
      Dim novo As New XElement("Contacto",
                               residencia.ToXML,
                               New XElement("Telefone", telefone),
                               New XElement("Email", email))
      Me.xml = novo
    End If

  End Sub

  Public Sub New(residencia As Residencia2122, telefone As String, email As String)

    If True Then
      Dim novo As New XElement("Contacto",
                               residencia.ToXML,
                               New XElement("Telefone", telefone),
                               New XElement("Email", email))
      Me.xml = novo
    End If

  End Sub

  ''' <summary>
  ''' With only a residence, xml is the residence's own element and is not wrapped in a Contacto
  ''' element.
  ''' </summary>
  Public Sub New(residencia As Residencia2122)

    Me.xml = residencia.ToXML

  End Sub

  Public Function ToXML() As XElement Implements IExportXML.ToXML
    Return Me.xml
  End Function

End Class
