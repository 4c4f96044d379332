' Builds the OutraInformacao XML element for a record from optional identifiers and flags, with
' one constructor per combination of inputs. Each constructor collects child elements in a local
' list, adding optional ones only when their value passes a check, then wraps the list in
' OutraInformacao and stores it in xml once. Children appear in the order they were added, so
' overloads emit Computador and Internet before NISS, NCGA, EscalaoAbonoFamilia, NIF, numSNS and
' NumUnicoAluno. Overloads that take an OutrasInfosEnsinoArtisticoMusica append its element after
' the list. ToXML returns the stored element and rebuilds nothing.
Imports System.Xml.Linq
Imports InovarMais.Core.Extensions.Collections

Public Class OutraInformacoes
    Implements IExportXML

#Region "Propriedades"
    ''' <summary>
    ''' Set only by the constructors; every ToXML call hands out this same element instance, so a
    ''' change a caller makes to it shows up in later calls.
    ''' </summary>
    Property xml As XElement
#End Region

#Region "Construtores"
    ''' <summary>
    ''' Shortest form: emits only the optional NISS, NCGA and EscalaoAbonoFamilia children, and if
    ''' none passes its check the result is an empty OutraInformacao element.
    ''' </summary>
    Sub New(ByVal niss As String, ByVal ncga As String, ByVal escalao As Integer)
        Dim lstobjs As New List(Of XElement)

        ' VB string comparison treats Nothing as equal to an empty string, so both Nothing and an
        ' empty niss skip the NISS element.
        If niss <> "" Then
            lstobjs.Add(<NISS><%= niss %></NISS>)
        End If

        ' The same Nothing-or-empty rule applies to NCGA.
        If ncga <> "" Then
            lstobjs.Add(<NCGA><%= ncga %></NCGA>)
        End If

        ' The escalation element is written only when IsIn matches 1, 2 or 3; for example, escalao
        ' 0 or 4 leaves EscalaoAbonoFamilia out.
        If escalao.IsIn(1, 2, 3) Then
            lstobjs.Add(<EscalaoAbonoFamilia><%= escalao %></EscalaoAbonoFamilia>)
        End If

        xml = <OutraInformacao>
                  <%= lstobjs %>
              </OutraInformacao>
    End Sub

    ''' <summary>
    ''' Computador and Internet are mandatory here and written lower-cased, so neither argument may
    ''' be Nothing or ToLower throws; ensinoArtisticoMusica must not be Nothing either, since its
    ''' ToXML is called.
    ''' </summary>
    Sub New(ByVal computador As String, ByVal internet As String, ByVal niss As String, ByVal ncga As String, ByVal escalao As String, ByVal ensinoArtisticoMusica As OutrasInfosEnsinoArtisticoMusica)

        Dim lstobjs As New List(Of XElement)

        'adicionaste o nodo computador mandatório com as mesmas regras e defaults solicitados
        'adicionaste o nodo internet mandatório com as mesmas regras e defaults solicitados
        lstobjs.Add(<Computador><%= computador.ToLower() %></Computador>)
        lstobjs.Add(<Internet><%= internet.ToLower() %></Internet>)

        If niss <> "" Then
            lstobjs.Add(<NISS><%= niss %></NISS>)
        End If

        If ncga <> "" Then
            lstobjs.Add(<NCGA><%= ncga %></NCGA>)
        End If

        If escalao.IsIn(1, 2, 3) Then
            lstobjs.Add(<EscalaoAbonoFamilia><%= escalao %></EscalaoAbonoFamilia>)
        End If

        '-- tratar aqui a construção do ensino artístico/música

        xml = <OutraInformacao>
                  <%= lstobjs %>
                  <%= ensinoArtisticoMusica.ToXML() %>
              </OutraInformacao>
    End Sub

    ''' <summary>
    ''' Writes FreguesiaResidencia first, then Computador and Internet, all three unconditionally;
    ''' only NISS is optional, and no NCGA, escalation or NIF element is produced.
    ''' </summary>
    Sub New(ByVal computador As String, ByVal internet As String, ByVal niss As String, ByVal Freguesia As String, ByVal Privado As Boolean)
        Dim lstobjs As New List(Of XElement)

        lstobjs.Add(<FreguesiaResidencia><%= Freguesia %></FreguesiaResidencia>)
        lstobjs.Add(<Computador><%= computador.ToLower() %></Computador>)
        lstobjs.Add(<Internet><%= internet.ToLower() %></Internet>)

        If niss <> "" Then
            lstobjs.Add(<NISS><%= niss %></NISS>)
        End If

        xml = <OutraInformacao>
                  <%= lstobjs %>
              </OutraInformacao>
    End Sub

    ''' <summary>
    ''' Adds the optional NIF to the shortest form, placed after EscalaoAbonoFamilia.
    ''' </summary>
    Sub New(ByVal niss As String, ByVal ncga As String, ByVal escalao As Integer, ByVal nif As Integer)
        Dim lstobjs As New List(Of XElement)

        If niss <> "" Then
            lstobjs.Add(<NISS><%= niss %></NISS>)
        End If

        If ncga <> "" Then
            lstobjs.Add(<NCGA><%= ncga %></NCGA>)
        End If

        If escalao.IsIn(1, 2, 3) Then
            lstobjs.Add(<EscalaoAbonoFamilia><%= escalao %></EscalaoAbonoFamilia>)
        End If

        ' Zero and negative values mean no NIF, so passing a default of 0 suppresses the element.
        If nif > 0 Then
            lstobjs.Add(<NIF><%= nif %></NIF>)
        End If

        xml = <OutraInformacao>
                  <%= lstobjs %>
              </OutraInformacao>
    End Sub

    ''' <summary>
    ''' Same as the computador/internet overload with the ensino artístico element, plus the
    ''' optional NIF before that element.
    ''' </summary>
    Sub New(ByVal computador As String, ByVal internet As String, ByVal niss As String, ByVal ncga As String, ByVal escalao As String, ByVal ensinoArtisticoMusica As OutrasInfosEnsinoArtisticoMusica, ByVal nif As Integer)

        Dim lstobjs As New List(Of XElement)

        'adicionaste o nodo computador mandatório com as mesmas regras e defaults solicitados
        'adicionaste o nodo internet mandatório com as mesmas regras e defaults solicitados
        lstobjs.Add(<Computador><%= computador.ToLower() %></Computador>)
        lstobjs.Add(<Internet><%= internet.ToLower() %></Internet>)

        If niss <> "" Then
            lstobjs.Add(<NISS><%= niss %></NISS>)
        End If

        If ncga <> "" Then
            lstobjs.Add(<NCGA><%= ncga %></NCGA>)
        End If

        If escalao.IsIn(1, 2, 3) Then
            lstobjs.Add(<EscalaoAbonoFamilia><%= escalao %></EscalaoAbonoFamilia>)
        End If

        If nif > 0 Then
            lstobjs.Add(<NIF><%= nif %></NIF>)
        End If

        '-- tratar aqui a construção do ensino artístico/música

        xml = <OutraInformacao>
                  <%= lstobjs %>
                  <%= ensinoArtisticoMusica.ToXML() %>
              </OutraInformacao>
    End Sub

    ''' <summary>
    ''' Extends the NIF form with numSNS, which is written even when sns is empty, and with an
    ''' optional NumUnicoAluno.
    ''' </summary>
    Sub New(ByVal niss As String, ByVal ncga As String, ByVal escalao As Integer, ByVal nif As Integer, ByVal sns As String, ByVal numUnicoAluno As String)
        Dim lstobjs As New List(Of XElement)

        If niss <> "" Then
            lstobjs.Add(<NISS><%= niss %></NISS>)
        End If

        If ncga <> "" Then
            lstobjs.Add(<NCGA><%= ncga %></NCGA>)
        End If

        If escalao.IsIn(1, 2, 3) Then
            lstobjs.Add(<EscalaoAbonoFamilia><%= escalao %></EscalaoAbonoFamilia>)
        End If

        If nif > 0 Then
            lstobjs.Add(<NIF><%= nif %></NIF>)
        End If

        lstobjs.Add(<numSNS><%= sns %></numSNS>)

        If (Not String.IsNullOrEmpty(numUnicoAluno)) Then
            ' Tabs anywhere in the value are removed before the outer spaces are trimmed, so a
            ' space, 12, a tab, 34 and a space become 1234.
            lstobjs.Add(<NumUnicoAluno><%= Trim(RTrim(LTrim(Replace(numUnicoAluno, vbTab, "")))) %></NumUnicoAluno>)
        End If

        xml = <OutraInformacao>
                  <%= lstobjs %>
              </OutraInformacao>
    End Sub

    ''' <summary>
    ''' Fullest form: every child the other overloads can emit except FreguesiaResidencia, with the
    ''' ensino artístico element last.
    ''' </summary>
    Sub New(ByVal computador As String, ByVal internet As String, ByVal niss As String, ByVal ncga As String, ByVal escalao As String, ByVal ensinoArtisticoMusica As OutrasInfosEnsinoArtisticoMusica, ByVal nif As Integer, ByVal sns As String, ByVal numUnicoAluno As String)

        Dim lstobjs As New List(Of XElement)

        'adicionaste o nodo computador mandatório com as mesmas regras e defaults solicitados
        'adicionaste o nodo internet mandatório com as mesmas regras e defaults solicitados
        lstobjs.Add(<Computador><%= computador.ToLower() %></Computador>)
        lstobjs.Add(<Internet><%= internet.ToLower() %></Internet>)

        If niss <> "" Then
            lstobjs.Add(<NISS><%= niss %></NISS>)
        End If

        If ncga <> "" Then
            lstobjs.Add(<NCGA><%= ncga %></NCGA>)
        End If

        If escalao.IsIn(1, 2, 3) Then
            lstobjs.Add(<EscalaoAbonoFamilia><%= escalao %></EscalaoAbonoFamilia>)
        End If

        If nif > 0 Then
            lstobjs.Add(<NIF><%= nif %></NIF>)
        End If

        lstobjs.Add(<numSNS><%= sns %></numSNS>)

        If (Not String.IsNullOrEmpty(numUnicoAluno)) Then
            lstobjs.Add(<NumUnicoAluno><%= Trim(RTrim(LTrim(Replace(numUnicoAluno, vbTab, "")))) %></NumUnicoAluno>)
        End If

        '-- tratar aqui a construção do ensino artístico/música

        xml = <OutraInformacao>
                  <%= lstobjs %>
                  <%= ensinoArtisticoMusica.ToXML() %>
              </OutraInformacao>
    End Sub

#End Region

    ''' <summary>
    ''' Returns the element the constructor stored.
    ''' </summary>
    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
