' Builds standalone XML fragments with VB XML literals for a person's identification, each parent
' and the guardian (EncarregadoEducacao). Each function takes plain strings and dates and returns
' a new XElement that the caller can place into a larger document. The only outside inputs are
' Service, which supplies control digits in Identificacao, and SharedVars.AnoExportar, which
' selects which guardian fields EncarregadoEducacao2122 writes and what it substitutes when values
' are missing.
Imports InovarMais.Core.Model.dbInovarMais
Imports InovarServices
Imports InovarServices.GLOBAL_.UtilService

Partial Public Class OldExport2122


    ''' <summary>
    ''' The type code selects where the control digits come from. Type "1" keeps the given number
    ''' and asks DaDigitoBI for the digit. Type "5" takes both values from the list that
    ''' DaControloCC returns. Any other type writes an empty DigitosControlo attribute and the
    ''' number unchanged.
    ''' </summary>
    Public Function Identificacao(nome As String, tipoIdentificacao As String, numeroIdentificacao As String, dataNascimento As Date, nacionalidade As String, naturalidade As String, sexo As String) As XElement
        Dim digitocontrolo As String = ""
        Dim NIC As String = numeroIdentificacao
        If tipoIdentificacao = "1" Then
            digitocontrolo = New Service().DaDigitoBI(numeroIdentificacao).ToString
        ElseIf tipoIdentificacao = "5" Then
            Dim controlo As List(Of String) = New Service().DaControloCC(numeroIdentificacao)
            ' For type "5" the written number is the last list entry rather than the raw input,
            ' and the digits are the first entry. If the list has one entry, both come from that
            ' entry. An empty list makes Last throw.
            NIC = controlo.Last()
            digitocontrolo = controlo.First
        End If
        ' Replace removes every space from the number, so "12 345 678" is written as "12345678".
        ' The birth date goes through UtilXml.FormataData rather than a fixed format string.
        Dim resultado = <Identificacao>
                            <Nome><%= nome %></Nome>
                            <BI Tipo=<%= tipoIdentificacao %> DigitosControlo=<%= digitocontrolo %>><%= Replace(NIC, " ", "") %></BI>
                            <DataNascimento><%= UtilXml.FormataData(dataNascimento) %></DataNascimento>
                            <Nacionalidade><%= nacionalidade %></Nacionalidade>
                            <Naturalidade><%= naturalidade %></Naturalidade>
                            <Sexo><%= sexo %></Sexo>
                        </Identificacao>
        Return resultado
    End Function

    ''' <summary>
    ''' A reduced form of Identificacao. It has no DigitosControlo attribute, no Nacionalidade and
    ''' no Naturalidade. The number is only stripped of spaces and is never passed to Service.
    ''' </summary>
    Public Function Identificacao_0M(nome As String, tipoIdentificacao As String, numeroIdentificacao As String, dataNascimento As Date, sexo As String) As XElement

        Dim resultado = <Identificacao>
                            <Nome><%= nome %></Nome>
                            <BI Tipo=<%= tipoIdentificacao %>><%= Replace(numeroIdentificacao, " ", "") %></BI>
                            <DataNascimento><%= UtilXml.FormataData(dataNascimento) %></DataNascimento>
                            <Sexo><%= sexo %></Sexo>
                        </Identificacao>
        Return resultado
    End Function

    ''' <summary>
    ''' Emits the five father fields in a fixed order, with values written exactly as given and no
    ''' trimming.
    ''' </summary>
    Public Function Pai(naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String) As XElement
        Dim resultado = <Pai>
                            <Naturalidade><%= naturalidade %></Naturalidade>
                            <Nacionalidade><%= nacionalidade %></Nacionalidade>
                            <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                            <Profissao><%= profissao %></Profissao>
                            <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
                        </Pai>
        Return resultado
    End Function

    ''' <summary>
    ''' Has the same field order as Pai under a Mae root, so any schema change should be made in
    ''' both.
    ''' </summary>
    Public Function Mae(naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String) As XElement
        Dim resultado = <Mae>
                            <Naturalidade><%= naturalidade %></Naturalidade>
                            <Nacionalidade><%= nacionalidade %></Nacionalidade>
                            <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                            <Profissao><%= profissao %></Profissao>
                            <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
                        </Mae>
        Return resultado
    End Function

    ''' <summary>
    ''' Builds the full guardian element. Identity and address handling depends on
    ''' SharedVars.AnoExportar: 2019 and later always writes BI and Sexo, earlier years write each
    ''' only when present, and 2018 also replaces a missing NIF and missing area codes with
    ''' placeholders.
    ''' </summary>
    Public Function EncarregadoEducacao2122(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String _
                                           , nome As String, tipoBI As String, digitoControloBI As String, BI As String, dataNascimento As Date, sexo As String, nif As String, morada As String, cpCompleto As String, codFreguesia As String _
                                            , codConcelho As String, codDistrito As String, telefone As String, email As String) As XElement
        Dim d = New InovarServices.GLOBAL_.UtilService
        Dim Atributos As New List(Of XElement)
        ' From 2019 on, BI and Sexo are added even when empty, so the output always has those
        ' elements.
        If SharedVars.AnoExportar >= 2019 Then
            Atributos.Add(
                          <BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>><%= BI %></BI>
                      )
            ' A Date left at its default value has year 1, so the year check skips it. A date such
            ' as 0001-01-01 produces no DataNascimento element.
            If dataNascimento.Year > 1900 Then
                Atributos.Add(
                              <DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>
                          )
            End If
            Atributos.Add(
                          <Sexo><%= sexo %></Sexo>
                      )
        Else
            ' Before 2019, BI is written only when a number exists and the type converts through
            ' CInteger to a value above zero.
            If Not String.IsNullOrEmpty(BI) AndAlso d.CInteger(tipoBI) > 0 Then
                Atributos.Add(<BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>><%= BI %></BI>)
            End If
            If dataNascimento.Year > 1900 Then
                Atributos.Add(<DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>)
            End If
            If Not String.IsNullOrEmpty(sexo) Then
                Atributos.Add(<Sexo><%= sexo %></Sexo>)
            End If
        End If

        Dim _codFreguesia As String = codFreguesia
        Dim _codConcelho As String = codConcelho
        Dim _codDistrito As String = codDistrito
        ' This branch applies only when the year is exactly 2018. A NIF that converts to 0 or is
        ' shorter than nine characters becomes "999999999", so "12345" is sent as nine nines.
        If SharedVars.AnoExportar = 2018 Then
            If d.CInteger(nif) = 0 OrElse nif.Length < 9 Then
                nif = "999999999"
            End If
            ' Empty codes become zero strings whose lengths match each level: six characters for
            ' parish, four for municipality and two for district.
            _codFreguesia = If(Not String.IsNullOrEmpty(codFreguesia), codFreguesia, "000000")
            _codConcelho = If(Not String.IsNullOrEmpty(codConcelho), codConcelho, "0000")
            _codDistrito = If(Not String.IsNullOrEmpty(codDistrito), codDistrito, "00")
        End If


        ' SplitCP returns a tuple. Item1 and Item2 are later trimmed and cut to four and three
        ' characters, while Item3 goes into CPLocal untouched.
        Dim cp = EncEducacao2122.SplitCP(cpCompleto)

        Dim AtributosContacto As New List(Of XElement)
        ' In years other than 2018 the parish code can still be empty. In that case an element
        ' marked xsi:nil="true" is written instead of leaving Freguesia out.
        If Not String.IsNullOrEmpty(_codFreguesia) Then
            AtributosContacto.Add(<Freguesia><%= _codFreguesia %></Freguesia>)
        Else
            AtributosContacto.Add(
                                      <Freguesia xsi:nil="true" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance"></Freguesia>
                                  )
        End If

        ' The Atributos list is embedded between Nome and NIF in insertion order: BI,
        ' DataNascimento, Sexo. Naturalidade and Nacionalidade are trimmed here, unlike in Pai and
        ' Mae. Telefone is written as the result of CInteger, not the raw text.
        Dim EncarregadoEducacao = <EncarregadoEducacao>
                                      <Parentesco><%= parentesco %></Parentesco>
                                      <DadosEE>
                                          <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                                          <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                                          <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                                          <Profissao><%= profissao %></Profissao>
                                          <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
                                          <Nome><%= nome %></Nome>
                                          <%= Atributos %>
                                          <NIF><%= nif %></NIF>
                                          <Contacto>
                                              <Residencia>
                                                  <Morada><%= morada %></Morada>
                                                  <CodigoPostal>
                                                      <CP4><%= Left(Trim(cp.Item1), 4) %></CP4>
                                                      <CP3><%= Left(Trim(cp.Item2), 3) %></CP3>
                                                      <CPLocal><%= cp.Item3 %></CPLocal>
                                                  </CodigoPostal>
                                                  <%= AtributosContacto %>
                                                  <Concelho><%= _codConcelho %></Concelho>
                                                  <Distrito><%= _codDistrito %></Distrito>
                                              </Residencia>
                                              <Telefone><%= d.CInteger(telefone) %></Telefone>
                                              <Email><%= email %></Email>
                                          </Contacto>
                                      </DadosEE>
                                  </EncarregadoEducacao>
        Return EncarregadoEducacao
    End Function

    ''' <summary>
    ''' An overload without identity or contact data. DadosEE holds only the five background fields.
    ''' </summary>
    Public Function EncarregadoEducacao(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String) As XElement
        Dim resultado = <EncarregadoEducacao>
                            <Parentesco><%= parentesco %></Parentesco>
                            <DadosEE>
                                <Naturalidade><%= naturalidade %></Naturalidade>
                                <Nacionalidade><%= nacionalidade %></Nacionalidade>
                                <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                                <Profissao><%= profissao %></Profissao>
                                <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
                            </DadosEE>
                        </EncarregadoEducacao>
        Return resultado
    End Function


    ''' <summary>
    ''' An overload that writes only the relationship, with no DadosEE element.
    ''' </summary>
    Public Function EncarregadoEducacao(parentesco As String) As XElement
        Dim resultado = <EncarregadoEducacao>
                            <Parentesco><%= parentesco %></Parentesco>
                        </EncarregadoEducacao>
        Return resultado
    End Function


End Class
