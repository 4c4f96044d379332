' Each of the three classes implements INivel by building, in its constructor, an XElement that
' describes a study level, and ToXML hands back that same element. Vocacional and DL357 nest their
' data under a Secundario root, while CET returns a bare CET element. Vocacional and CET set
' pkMatricula from their constructor and DL357 sets pkIdent; the other key stays 0 until a caller
' assigns it. ToXML returns the stored reference rather than a copy, so edits made to it by a
' caller persist in later calls.
Imports Evviro.Scripting.LP23
Imports InovarMais.Core

#Region "Secundário"


Namespace Niveis

  Public Class Vocacional
    Implements INivel

    ''' <summary>
    ''' Backing field for the public xml property; assigning that property replaces the element that
    ''' ToXML returns.
    ''' </summary>
    Private _xml As XElement
    Public Property xml() As XElement
      Get
        Return _xml
      End Get
      Set(value As XElement)
        _xml = value
      End Set
    End Property

    Sub New(duracaoCurso As DuracaoCursoVoc, ano As AnosCursoVoc, areaFormacao As AreaDeFormacaoVocSecundario, pkMatricula As Integer)


      Me.pkMatricula = pkMatricula

      Dim Secundario As New XElement("Secundario")
      ' The enum arguments are written as their underlying integer values through CInt, so the
      ' element text holds numbers, not enum names.
      Dim Vocacional As New XElement("Vocacional",
                                     New XElement("DuracaoCurso", CInt(duracaoCurso)),
                                     New XElement("Ano", CInt(ano)),
                                     New XElement("AreaFormacao", CInt(areaFormacao)))

      Secundario.Add(Vocacional)


      ' The Secundario root, not the inner Vocacional element, becomes the result of ToXML.
      Me.xml = Secundario

    End Sub


    Private _pkIdent As Integer
    Public Property pkIdent() As Integer Implements INivel.pkIdent
      Get
        Return _pkIdent
      End Get
      Set(value As Integer)
        _pkIdent = value
      End Set
    End Property

    Private _pkMatricula As Integer
    Public Property pkMatricula() As Integer Implements INivel.pkMatricula
      Get
        Return _pkMatricula
      End Get
      Set(value As Integer)
        _pkMatricula = value
      End Set
    End Property

    Public Function ToXML() As XElement Implements INivel.ToXML
      ' Returns whatever xml currently holds, which is the constructor's element unless the
      ' property was reassigned.
      Return xml
    End Function

  End Class

  Public Class DL357
    Implements INivel

    Private _xml As XElement
    Public Property xml() As XElement
      Get
        Return _xml
      End Get
      Set(value As XElement)
        _xml = value
      End Set
    End Property

    Sub New(modalidade As Modalidades, pkIdent As Integer)

      ' Only pkIdent is set here, so pkMatricula keeps its default of 0.
      Me.pkIdent = pkIdent
      Dim Secundario As New XElement("Secundario")
      ' Modalidade is stored as its integer value, nested as Secundario/DL357/Modalidade.
      Dim dL357 As New XElement("DL357", New XElement("Modalidade", CInt(modalidade)))
      Secundario.Add(dL357)
      Me.xml = Secundario

    End Sub


    Private _pkIdent As Integer
    Public Property pkIdent() As Integer Implements INivel.pkIdent
      Get
        Return _pkIdent
      End Get
      Set(value As Integer)
        _pkIdent = value
      End Set
    End Property

    Private _pkMatricula As Integer
    Public Property pkMatricula() As Integer Implements INivel.pkMatricula
      Get
        Return _pkMatricula
      End Get
      Set(value As Integer)
        _pkMatricula = value
      End Set
    End Property

    Public Function ToXML() As XElement Implements INivel.ToXML
      Return xml
    End Function

  End Class

  Public Class CET
    Implements INivel

    Private _xml As XElement
    Public Property xml() As XElement
      Get
        Return _xml
      End Get
      Set(value As XElement)
        _xml = value
      End Set
    End Property

    Sub New(ano As Integer, curso As Integer, pkMatricula As Integer)

      Me.pkMatricula = pkMatricula

      ' Ano and Curso are plain integers written as given, without a Secundario wrapper.
      Dim CET As New XElement("CET", New XElement("Ano", ano), New XElement("Curso", curso))
      Me.xml = CET

    End Sub


    Private _pkIdent As Integer
    Public Property pkIdent() As Integer Implements INivel.pkIdent
      Get
        Return _pkIdent
      End Get
      Set(value As Integer)
        _pkIdent = value
      End Set
    End Property

    Private _pkMatricula As Integer
    Public Property pkMatricula() As Integer Implements INivel.pkMatricula
      Get
        Return _pkMatricula
      End Get
      Set(value As Integer)
        _pkMatricula = value
      End Set
    End Property

    Public Function ToXML() As XElement Implements INivel.ToXML
      Return xml
    End Function

  End Class


End Namespace
#End Region
