''' <summary>
''' Builds an "Aluno" XML element once, in the constructor, from the ToXML output of the parts it is
''' given, and ToXML hands back that stored element. Both constructors add the NumerAl attribute
''' only for a positive student number. The longer overload places the Contacto and Filiacao
''' sections between identification and school information. Child sections keep the order of the
''' arguments, and a part whose ToXML returns Nothing is left out, because XElement skips null
''' content.
''' </summary>
Public Class Aluno
  Implements IExportXML

  Public Property xml As XElement

  Public Sub New(numAluno As Integer, identificacao As Identificacao, infoEscolar As InformacaoEscolar, outrasInfo As OutraInformacoes)

    ' Zero or a negative number omits NumerAl, so numAluno = 0 gives an <Aluno> with only child
    ' elements.
    If numAluno > 0 Then

      Dim novoXml As New XElement("Aluno",
                                  New XAttribute("NumerAl", numAluno),
                                  identificacao.ToXML,
                                  infoEscolar.ToXML,
                                  outrasInfo.ToXML)
      Me.xml = novoXml

    Else

      Dim novoXml As New XElement("Aluno",
                                  identificacao.ToXML,
                                  infoEscolar.ToXML,
                                  outrasInfo.ToXML)
      Me.xml = novoXml
    End If

  End Sub

  Public Sub New(numAluno As Integer, identificacao As Identificacao, contacto As Contacto, filiacao As Filiacao, infoEscolar As InformacaoEscolar, outrasInfo As OutraInformacoes)

    If numAluno > 0 Then

      Dim novoXml As New XElement("Aluno",
                                  New XAttribute("NumerAl", numAluno),
                                  identificacao.ToXML,
                                  contacto.ToXML,
                                  filiacao.ToXML,
                                  infoEscolar.ToXML,
                                  outrasInfo.ToXML)
      Me.xml = novoXml

    Else

      Dim novoXml As New XElement("Aluno",
                                  identificacao.ToXML,
                                  contacto.ToXML,
                                  filiacao.ToXML,
                                  infoEscolar.ToXML,
                                  outrasInfo.ToXML)
      Me.xml = novoXml
    End If

  End Sub

  ''' <summary>
  ''' This returns the element built at construction; xml is publicly settable, so assigning it
  ''' later changes what is exported.
  ''' </summary>
  Public Function ToXML() As XElement Implements IExportXML.ToXML
    Return xml
  End Function

End Class
