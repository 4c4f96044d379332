' Builds the "EncarregadoEducacao" XML element for a student's guardian. Each constructor
' assembles the whole element and stores it in the xml property, and ToXML returns that stored
' element. EncEducacao2122 has two constructors that share the same identity rules. Those rules
' branch on SharedVars.AnoExportar, and both constructors break the postal code apart with
' SplitCP. The long constructor nests the address under Contacto/Residencia with parish,
' municipality, district, phone and email, while the short one places the address directly in
' Contacto. EncEducacao writes only the kinship code for parents and adds personal details for
' other guardians.
Imports System.Xml.Linq
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.String

Public Class EncEducacao2122
    Implements IExportXML

    ''' <summary>
    ''' Set only inside the constructors; ToXML returns this same instance, so a change a caller
    ''' makes to it shows up in later calls.
    ''' </summary>
    Public Property xml As XElement

    Public Sub New(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String, nome As String, tipoBI As String, digitoControloBI As String, BI As String, dataNascimento As Date, sexo As String, nif As String, morada As String, cpCompleto As String, codFreguesia As String, codConcelho As String, codDistrito As String, telefone As String, email As String)

        Dim util = New InovarServices.GLOBAL_.UtilService()
        Dim childsBI = New List(Of XElement)

        ' The default applies before the year branch, so both branches see "F" when no sex is
        ' given.
        If String.IsNullOrEmpty(sexo) Then
            sexo = "F"
        End If

        ' After 2018, BI and Sexo are always written, whatever BI and tipoBI hold, and NIF is left
        ' as given. From 2018 back, BI needs a non-empty number and a tipoBI that util.CInteger
        ' turns into a positive value, and NIF gets a fallback.
        If SharedVars.AnoExportar > 2018 Then
            ' A Nothing inside XElement content is ignored, so DigitosControlo is left out only
            ' when digitoControloBI is Nothing; an empty string still writes the attribute.
            childsBI.Add(New XElement("BI", New XAttribute("Tipo", tipoBI), If(digitoControloBI Is Nothing, Nothing, New XAttribute("DigitosControlo", digitoControloBI)), BI))
            ' An unset Date is 0001-01-01, so this test drops a missing birth date instead of
            ' writing "0001-01-01".
            If dataNascimento.Year > 1900 Then
                childsBI.Add(New XElement("DataNascimento", dataNascimento.ToString("yyyy-MM-dd")))
            End If
            childsBI.Add(New XElement("Sexo", sexo))
        Else
            If Not String.IsNullOrEmpty(BI) AndAlso util.CInteger(tipoBI) > 0 Then
                childsBI.Add(New XElement("BI", New XAttribute("Tipo", tipoBI), If(digitoControloBI Is Nothing, Nothing, New XAttribute("DigitosControlo", digitoControloBI)), BI))
            End If
            If dataNascimento.Year > 1900 Then
                childsBI.Add(New XElement("DataNascimento", dataNascimento.ToString("yyyy-MM-dd")))
            End If
            If Not String.IsNullOrEmpty(sexo) Then
                childsBI.Add(New XElement("Sexo", sexo))
            End If

            ' For example, "12345" is non-zero but shorter than 9 characters, so it becomes
            ' "999999999".
            If util.CInteger(nif) = 0 OrElse nif.Length < 9 Then
                nif = "999999999"
            End If
        End If


        ' The tuple's first two parts are later trimmed and cut to 4 and 3 characters. For
        ' example, a cp4 of " 10001" is written as "1000".
        Dim cp = SplitCP(cpCompleto)

        Dim childsCa = New List(Of XElement)
        ' With no parish code, the element gets xsi:nil="true" and declares the xsi prefix on
        ' itself, so it is written as explicitly null rather than missing.
        If Not String.IsNullOrEmpty(codFreguesia) Then
            childsCa.Add(New XElement("Freguesia", codFreguesia))
        Else
            childsCa.Add(New XElement("Freguesia", New XAttribute(XName.Get("nil", "http://www.w3.org/2001/XMLSchema-instance"), "true"), "", New XAttribute(XNamespace.Xmlns + "xsi", "http://www.w3.org/2001/XMLSchema-instance")))
        End If


        Dim xmlEE As New XElement("EncarregadoEducacao")
        Dim attrs As List(Of Object) = New List(Of Object)

        xmlEE.Add(New XElement("Parentesco", parentesco))
        ' XElement flattens list content, so the childsBI entries land in place between Nome and
        ' NIF, in the order the year branch added them.
        xmlEE.Add(New XElement("DadosEE",
                                        New XElement("Naturalidade", Trim(naturalidade)),
                                        New XElement("Nacionalidade", Trim(nacionalidade)),
                                        New XElement("FormacaoAcademica", formacaoAcademica),
                                        New XElement("Profissao", profissao),
                                        New XElement("SituacaoEmprego", situacaoEmprego),
                                        New XElement("Nome", nome),
                                        childsBI,
                                        New XElement("NIF", nif),
                                        New XElement("Contacto",
                                                     New XElement("Residencia",
                                                                   New XElement("Morada", morada),
                                                                   New XElement("CodigoPostal",
                                                                                New XElement("CP4", Left(Trim(cp.Item1), 4)),
                                                                                New XElement("CP3", Left(Trim(cp.Item2), 3)),
                                                                                New XElement("CPLocal", cp.Item3)),
                                                                    childsCa,
                                                                   New XElement("Concelho", codConcelho),
                                                                   New XElement("Distrito", codDistrito)),
                                                    New XElement("Telefone", util.CInteger(telefone)),
                                                    New XElement("Email", email))))

        xmlEE.Add(attrs)
        xml = xmlEE
    End Sub

    ''' <summary>
    ''' Same identity rules as the long constructor, except that after 2018 the document element is
    ''' named DocIdent instead of BI. There are no parish, district, phone or email fields, and the
    ''' municipality is written as ConcelhoResidencia.
    ''' </summary>
    Public Sub New(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String, nome As String, tipoBI As String, digitoControloBI As String, BI As String, dataNascimento As Date, sexo As String, nif As String, morada As String, cpCompleto As String, codConcelho As String)
        Dim util = New InovarServices.GLOBAL_.UtilService()
        Dim childsBI = New List(Of XElement)

        If String.IsNullOrEmpty(sexo) Then
            sexo = "F"
        End If

        If SharedVars.AnoExportar > 2018 Then
            childsBI.Add(New XElement("DocIdent", New XAttribute("Tipo", tipoBI), If(digitoControloBI Is Nothing, Nothing, New XAttribute("DigitosControlo", digitoControloBI)), BI))
            If dataNascimento.Year > 1900 Then
                childsBI.Add(New XElement("DataNascimento", dataNascimento.ToString("yyyy-MM-dd")))
            End If
            childsBI.Add(New XElement("Sexo", sexo))
        Else
            If Not String.IsNullOrEmpty(BI) AndAlso util.CInteger(tipoBI) > 0 Then
                childsBI.Add(New XElement("BI", New XAttribute("Tipo", tipoBI), If(digitoControloBI Is Nothing, Nothing, New XAttribute("DigitosControlo", digitoControloBI)), BI))
            End If
            If dataNascimento.Year > 1900 Then
                childsBI.Add(New XElement("DataNascimento", dataNascimento.ToString("yyyy-MM-dd")))
            End If
            If Not String.IsNullOrEmpty(sexo) Then
                childsBI.Add(New XElement("Sexo", sexo))
            End If

            If util.CInteger(nif) = 0 OrElse nif.Length < 9 Then
                nif = "999999999"
            End If
        End If


        Dim cp = SplitCP(cpCompleto)
        Dim EE As New XElement("EncarregadoEducacao")
        Dim EEattrs As List(Of Object) = New List(Of Object)

        EE.Add(New XElement("Parentesco", parentesco))
        ' Here Nome, the identity elements and NIF come before Naturalidade, unlike the long
        ' constructor, and Morada sits directly under Contacto.
        EE.Add(New XElement("DadosEE",
                                        New XElement("Nome", nome),
                                        childsBI,
                                        New XElement("NIF", nif),
                                        New XElement("Naturalidade", Trim(naturalidade)),
                                        New XElement("Nacionalidade", Trim(nacionalidade)),
                                        New XElement("FormacaoAcademica", formacaoAcademica),
                                        New XElement("Profissao", profissao),
                                        New XElement("SituacaoEmprego", situacaoEmprego),
                                        New XElement("Contacto",
                                                     New XElement("Morada", morada),
                                                     New XElement("CodigoPostal",
                                                                    New XElement("CP4", Left(Trim(cp.Item1), 4)),
                                                                    New XElement("CP3", Left(Trim(cp.Item2), 3)),
                                                                    New XElement("CPLocal", cp.Item3)),
                                                    New XElement("ConcelhoResidencia", codConcelho))))
        EE.Add(EEattrs)
        xml = EE
    End Sub

    ''' <summary>
    ''' Splits "CP4-CP3 Localidade" into three parts, defaulting to "0000", "000" and "".
    ''' Example: "1000-100 Lisboa" or "1000 - 100 Lisboa" gives cp4 "1000"; the remainder, without
    ''' its leading dash and spaces, is "100 Lisboa", so cp3 is "100" and the locality is "Lisboa".
    ''' Null or empty input returns the defaults.
    ''' </summary>
    Public Shared Function SplitCP(codigoPostalLocalidade As String) As Tuple(Of String, String, String)

        ' These defaults are returned unchanged for null or empty input, and they are also the
        ' values used for any part that cannot be parsed.
        Dim cp4 As String = "0000", cp3 As String = "000", localidade As String = ""
        If codigoPostalLocalidade IsNot Nothing AndAlso Not String.IsNullOrEmpty(codigoPostalLocalidade) Then

            Dim parts() As String = codigoPostalLocalidade.Split("-")

            If parts.Length > 0 Then

                ' Input without a dash is split on spaces instead. For "1000 Lisboa", the dash
                ' split gives one non-numeric part, the space split gives "1000" and "Lisboa", so
                ' cp4 is "1000". The rest is "Lisboa", which is not numeric, so cp3 stays "000"
                ' and the locality is "Lisboa".
                If Not IsNumeric(parts(0)) Then
                    parts = codigoPostalLocalidade.Split(" ")
                    cp4 = If(IsNumeric(parts(0)), parts(0), "0000")
                Else
                    cp4 = parts(0)
                End If

                ' A single part means only cp4 was found. For example, "1000" returns "1000",
                ' "000" and "".
                If parts.Length > 1 Then
                    ' Replace removes every occurrence of the cp4 text, not only the leading one.
                    ' After that, surrounding spaces and the dash are stripped, so "1000 - 100
                    ' Lisboa" and "1000-100 Lisboa" both leave "100 Lisboa".
                    Dim restPart = codigoPostalLocalidade.Replace(cp4, "").Trim().TrimStart("-"c).Trim()

                    Dim tpart() As String = restPart.Split(" ")
                    ' When the first word of the rest is not numeric, the whole rest becomes the
                    ' locality and cp3 keeps its default.
                    If String.IsNullOrEmpty(tpart(0)) OrElse Not IsNumeric(tpart(0)) Then
                        cp3 = "000"
                        localidade = restPart
                    Else
                        cp3 = tpart(0).Replace("-", "")
                        ' The locality is the rest with the cp3 word removed and then trimmed. For
                        ' example, "100 Lisboa" gives "Lisboa", and "100" alone gives "".
                        localidade = restPart.Replace(tpart(0), "").Trim
                    End If

                End If

            End If
        End If

        Return New Tuple(Of String, String, String)(cp4, cp3, localidade)

    End Function

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        ' _xml is the backing field of the xml property, so this returns the element the
        ' constructor built.
        Return _xml
    End Function
End Class
''' <summary>
''' Builds the shorter guardian element, which has no identity, NIF or contact data.
''' </summary>
Public Class EncEducacao
    Implements IExportXML

    ''' <summary>The guardian's kinship codes that stand for a parent.</summary>
    Public Enum ParentescoEE
        Pai = 1
        Mae = 2
    End Enum

    Public Property xml As XElement
    Public Sub New(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String)
        ' When IsIn matches parentesco against 1 or 2, the values of ParentescoEE.Pai and Mae,
        ' only the Parentesco element is written. Any other kinship also gets a DadosEE block.
        If parentesco.IsIn({1, 2}) Then
            Dim node = New XElement("EncarregadoEducacao")
            node.Add(New XElement("Parentesco", parentesco))
            xml = node
        Else
            Dim node = New XElement("EncarregadoEducacao")
            node.Add(New XElement("Parentesco", parentesco))

            ' Naturalidade and Nacionalidade are trimmed, while the other three values are written
            ' as given.
            node.Add(New XElement("DadosEE",
                                  New XElement("Naturalidade", Trim(naturalidade)),
                                  New XElement("Nacionalidade", Trim(nacionalidade)),
                                  New XElement("FormacaoAcademica", formacaoAcademica),
                                  New XElement("Profissao", profissao),
                                  New XElement("SituacaoEmprego", situacaoEmprego)))
            xml = node
        End If
    End Sub


    ''' <summary>
    ''' Returns the element stored by the constructor, so every call gives the same instance.
    ''' </summary>
    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
