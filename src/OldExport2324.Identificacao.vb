' Builds the XML fragments that describe a person's identification, the father, the mother and the
' guardian for an export. Each function returns a standalone XElement and keeps no state, so
' callers can combine the fragments in any order. Identificacao derives the identification control
' digits through Service calls chosen by the document type code. EncarregadoEducacao2122 reads
' SharedVars.AnoExportar to decide which guardian elements are optional and which get default
' values. The remaining functions only wrap their arguments in fixed element structures.
Imports InovarDLL
Imports InovarServices
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Xml.XPath


Partial Public Class OldExport2324
    ''' <summary>
    ''' Returns an Identificacao element whose BI child carries the type, the control digits and the
    ''' number. The control digits and the number are worked out first, depending on
    ''' tipoIdentificacao.
    ''' </summary>
    Public Function Identificacao(nome As String,
                                  tipoIdentificacao As String,
                                  numeroIdentificacao As String,
                                  dataNascimento As Date,
                                  nacionalidade As String,
                                  naturalidade As String,
                                  sexo As String) As XElement

        ' For any type other than "1" or "5", these defaults stay in place, so DigitosControlo is
        ' an empty string and the number is written as received.
        Dim digito = ""
        Dim numeroIdentificacaoSemDigito = numeroIdentificacao

        If tipoIdentificacao = "1" Then
            Dim s As New Service
            ' For type "1", the number is kept whole and only the digit comes from DaDigitoBI,
            ' converted to text.
            digito = s.DaDigitoBI(numeroIdentificacao).ToString
        ElseIf tipoIdentificacao = "5" Then
            Dim s As New Service
            ' For type "5", the returned sequence supplies both parts: its last item replaces the
            ' number and its first item becomes the digit. If it holds only one item, both take
            ' that value. If it is empty, First and Last throw.
            Dim listDP = s.DaControloCC(numeroIdentificacao)

            numeroIdentificacaoSemDigito = listDP.Last
            digito = listDP.First
        End If

        Dim pI = New XElement("Identificacao",
                  New XElement("Nome", nome),
                  New XElement("BI", New XAttribute("Tipo", tipoIdentificacao), New XAttribute("DigitosControlo", digito), Replace(numeroIdentificacaoSemDigito, " ", "")),
                  New XElement("DataNascimento", UtilXml.FormataData(dataNascimento)),
                  New XElement("Nacionalidade", nacionalidade),
                  New XElement("Naturalidade", naturalidade),
                  New XElement("Sexo", sexo)
        )
        Return pI
    End Function

    ''' <summary>
    ''' Variant with no DigitosControlo attribute and no nationality or birthplace elements. The
    ''' number is still written with its spaces removed.
    ''' </summary>
    Public Function Identificacao_0M(nome As String,
                                     tipoIdentificacao As String,
                                     numeroIdentificacao As String,
                                     dataNascimento As Date,
                                     sexo As String) As XElement

        Dim pI = New XElement("Identificacao",
                  New XElement("Nome", nome),
                  New XElement("BI", New XAttribute("Tipo", tipoIdentificacao), Replace(numeroIdentificacao, " ", "")),
                  New XElement("DataNascimento", UtilXml.FormataData(dataNascimento)),
                  New XElement("Sexo", sexo)
        )
        Return pI
    End Function

    ''' <summary>
    ''' Pai and Mae build the same five children in the same fixed order and differ only in the root
    ''' name.
    ''' </summary>
    Public Function Pai(naturalidade As String,
                        nacionalidade As String,
                        formacaoAcademica As String,
                        profissao As String,
                        situacaoEmprego As String) As XElement

        Dim p = New XElement("Pai",
                             New XElement("Naturalidade", naturalidade),
                             New XElement("Nacionalidade", nacionalidade),
                             New XElement("FormacaoAcademica", formacaoAcademica),
                             New XElement("Profissao", profissao),
                             New XElement("SituacaoEmprego", situacaoEmprego)
                             )

        Return p
    End Function

    Public Function Mae(naturalidade As String,
                        nacionalidade As String,
                        formacaoAcademica As String,
                        profissao As String,
                        situacaoEmprego As String) As XElement

        Dim p = New XElement("Mae",
                             New XElement("Naturalidade", naturalidade),
                             New XElement("Nacionalidade", nacionalidade),
                             New XElement("FormacaoAcademica", formacaoAcademica),
                             New XElement("Profissao", profissao),
                             New XElement("SituacaoEmprego", situacaoEmprego)
                            )

        Return p
    End Function

    ''' <summary>
    ''' Builds the full guardian element. Which BI, date and sex elements appear, and the NIF and
    ''' area-code defaults, depend on the export year. A missing Freguesia is written as xsi:nil
    ''' instead of an empty element.
    ''' </summary>
    Function EncarregadoEducacao2122(parentesco As String,
                                     naturalidade As String,
                                     nacionalidade As String,
                                     formacaoAcademica As String,
                                     profissao As String,
                                     situacaoEmprego As String,
                                     nome As String,
                                     tipoBI As String,
                                     digitoControloBI As String,
                                     BI As String,
                                     dataNascimento As Date,
                                     sexo As String,
                                     nif As String,
                                     morada As String,
                                     cpCompleto As String,
                                     codFreguesia As String,
                                     codConcelho As String,
                                     codDistrito As String,
                                     telefone As String,
                                     email As String) As XElement

        Dim utilService As New InovarServices.GLOBAL_.UtilService

        Dim listaDadosEE = New List(Of XElement)

        ' From 2019 on, BI and Sexo are always written, even when empty. The date is written only
        ' when its year is after 1900, so an unset Date (year 1) is dropped.
        If SharedVars.AnoExportar >= 2019 Then
            listaDadosEE.Add(New XElement("BI", New XAttribute("Tipo", tipoBI), New XAttribute("DigitosControlo", digitoControloBI), BI))

            '2019 - Programação CNEF - Alteração do número de dígitos do BI ou Bilhete de Identidade Permanente (BIP)
            If dataNascimento.Year > 1900 Then
                listaDadosEE.Add(New XElement("DataNascimento", dataNascimento.ToString("yyyy-MM-dd")))
            End If

            listaDadosEE.Add(New XElement("Sexo", sexo))
        Else
            ' Before 2019, BI is written only when the number is non-empty and tipoBI converts to
            ' a positive integer. Sexo is written only when it is non-empty.
            If Not String.IsNullOrEmpty(BI) AndAlso utilService.CInteger(tipoBI) > 0 Then listaDadosEE.Add(New XElement("BI", New XAttribute("Tipo", tipoBI), New XAttribute("DigitosControlo", digitoControloBI), BI))

            If dataNascimento.Year > 1900 Then listaDadosEE.Add(New XElement("DataNascimento", dataNascimento.ToString("yyyy-MM-dd")))

            If Not String.IsNullOrEmpty(sexo) Then listaDadosEE.Add(New XElement("Sexo", sexo))
        End If

        '2018 - Continua a não ser obrigatório exceptuando NIF que tem de ser diferente de zero
        'NIF 999999999
        Dim freguesia_ As String = codFreguesia
        Dim concelho_ As String = codConcelho
        Dim distrito_ As String = codDistrito

        ' Applies only when the export year is exactly 2018. A NIF that converts to zero or is
        ' shorter than nine characters becomes "999999999", so "12345" is replaced. Empty area
        ' codes become zero-filled strings of six, four and two characters. In other years all
        ' these values pass through as given.
        If SharedVars.AnoExportar = 2018 Then
            If utilService.CInteger(nif) = 0 OrElse nif.Length < 9 Then nif = "999999999"

            freguesia_ = If(String.IsNullOrEmpty(codFreguesia), "000000", codFreguesia)
            concelho_ = If(String.IsNullOrEmpty(codConcelho), "0000", codConcelho)
            distrito_ = If(String.IsNullOrEmpty(codDistrito), "00", codDistrito)
        End If

        ' The postal code is split into a three-part tuple. CP4 and CP3 are trimmed and cut to
        ' four and three characters, so a first part of " 1000 " gives "1000". The third part is
        ' used unchanged.
        Dim cpCompletoTupla = InovarServices.EncEducacao2122.SplitCP(cpCompleto)

        Dim lista_xelements_nipc_atributo_nil As New List(Of XElement)
        Dim atributosNamespace As New List(Of XAttribute)

        'Não permitir que o elemento fique  <Freguesia />
        'Se não tem, tem de ter o seguinte: <Freguesia xsi:nil="true"></Freguesia>
        If Not String.IsNullOrEmpty(freguesia_) Then
            lista_xelements_nipc_atributo_nil.Add(New XElement("Freguesia", freguesia_))
        Else
            lista_xelements_nipc_atributo_nil.Add(New XElement("Freguesia", New XAttribute(XName.Get("nil", "http://www.w3.org/2001/XMLSchema-instance"), "true"), ""))
            atributosNamespace.Add(New XAttribute(XNamespace.Xmlns + "xsi", "http://www.w3.org/2001/XMLSchema-instance"))
        End If

        ' The lists are inserted as children in place. The year-dependent BI, DataNascimento and
        ' Sexo elements sit between Nome and NIF, and the Freguesia element sits between
        ' CodigoPostal and Concelho. Telefone is written as the integer conversion of the input
        ' string.
        Dim ee As XElement = New XElement("EncarregadoEducacao",
                                           New XElement("Parentesco", parentesco),
                                           New XElement("DadosEE",
                                               New XElement("Naturalidade", Trim(naturalidade)),
                                               New XElement("Nacionalidade", Trim(nacionalidade)),
                                               New XElement("FormacaoAcademica", formacaoAcademica),
                                               New XElement("Profissao", profissao),
                                               New XElement("SituacaoEmprego", situacaoEmprego),
                                               New XElement("Nome", nome),
                                                listaDadosEE,
                                               New XElement("NIF", nif),
            New XElement("Contacto",
                New XElement("Residencia",
                             New XElement("Morada", morada),
                             New XElement("CodigoPostal",
                                  New XElement("CP4", Left(Trim(cpCompletoTupla.Item1), 4)),
                                  New XElement("CP3", Left(Trim(cpCompletoTupla.Item2), 3)),
                                  New XElement("CPLocal", cpCompletoTupla.Item3)),
                             lista_xelements_nipc_atributo_nil,
                             New XElement("Concelho", concelho_),
                             New XElement("Distrito", distrito_)),
                New XElement("Telefone", utilService.CInteger(telefone)),
                New XElement("Email", email)
                                   )
                                   ),
                                   atributosNamespace)

        Return ee
    End Function
    ''' <summary>
    ''' Short overload that writes Parentesco plus only the five descriptive DadosEE fields, with no
    ''' identification or contact data.
    ''' </summary>
    Function EncarregadoEducacao(parentesco As String,
                                 naturalidade As String,
                                 nacionalidade As String,
                                 formacaoAcademica As String,
                                 profissao As String,
                                 situacaoEmprego As String) As XElement

        Dim p = New XElement("EncarregadoEducacao",
                             New XElement("Parentesco", parentesco),
                             New XElement("DadosEE",
                                          New XElement("Naturalidade", naturalidade),
                                          New XElement("Nacionalidade", nacionalidade),
                                          New XElement("FormacaoAcademica", formacaoAcademica),
                                          New XElement("Profissao", profissao),
                                          New XElement("SituacaoEmprego", situacaoEmprego)
                                          )
                            )
        Return p
    End Function

    ''' <summary>
    ''' Smallest form, carrying only the relationship, for cases where no guardian details are
    ''' exported.
    ''' </summary>
    Function EncarregadoEducacao(parentesco As String) As XElement

        Dim p = New XElement("EncarregadoEducacao",
                             New XElement("Parentesco", parentesco)
                            )
        Return p
    End Function
End Class
