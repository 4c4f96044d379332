' Builds XML fragments with VB XML literals for an export record: a person's identification,
' father and mother details, and the guardian. Each function turns plain strings and dates into a
' standalone XElement for the caller to place in a larger document. The only shared state read is
' SharedVars.AnoExportar, which controls which guardian fields are always written and which get
' placeholder defaults. Service supplies check digits for two identification types, and
' UtilService supplies the integer conversion used by the guardian builder. The xsi namespace
' import is needed for the nil attribute written on an empty Freguesia.
Imports InovarServices
Imports SubSonic.Utilities
Imports System.Xml.Linq
Imports System.Security.Cryptography
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
Partial Public Class OldExport2425
    ''' <summary>
    ''' The check digits and the number written into BI depend on tipoIdentificacao. For "1",
    ''' DaDigitoBI gives the check digits and the number is kept. For "5", DaControloCC returns a
    ''' sequence: its first item becomes DigitosControlo and its last item replaces the number. Any
    ''' other type gets an empty DigitosControlo attribute. In every case the number is written with
    ''' all spaces removed.
    ''' </summary>
    Function Identificacao(ByVal nome As String, ByVal tipoIdentificacao As String, ByVal numeroIdentificacao As String, ByVal dataNascimento As Date, ByVal nacionalidade As String, ByVal naturalidade As String, ByVal sexo As String) As XElement
        Dim digitosControlo = ""
        Dim identKey = numeroIdentificacao

        If tipoIdentificacao = "1" Then
            digitosControlo = New Service().DaDigitoBI(numeroIdentificacao).ToString
        ElseIf tipoIdentificacao = "5" Then
            Dim res = New Service().DaControloCC(numeroIdentificacao)
            identKey = res.Last
            digitosControlo = res.First
        End If

        Return <Identificacao>
                   <Nome><%= nome %></Nome>
                   <BI Tipo=<%= tipoIdentificacao %>
                       DigitosControlo=<%= digitosControlo %>><%= Replace(identKey, " ", "") %></BI>
                   <DataNascimento><%= UtilXml.FormataData(dataNascimento) %></DataNascimento>
                   <Nacionalidade><%= nacionalidade %></Nacionalidade>
                   <Naturalidade><%= naturalidade %></Naturalidade>
                   <Sexo><%= sexo %></Sexo>
               </Identificacao>
    End Function

    ''' <summary>
    ''' This is a reduced form of Identificacao. It has no check digit lookup, no DigitosControlo
    ''' attribute and no Nacionalidade or Naturalidade. It still removes spaces from the number and
    ''' formats the date with UtilXml.FormataData.
    ''' </summary>
    Function Identificacao_0M(ByVal nome As String, ByVal tipoIdentificacao As String, ByVal numeroIdentificacao As String, ByVal dataNascimento As Date, ByVal sexo As String) As XElement

        Return <Identificacao>
                   <Nome><%= nome %></Nome>
                   <BI Tipo=<%= tipoIdentificacao %>><%= Replace(numeroIdentificacao, " ", "") %></BI>
                   <DataNascimento><%= UtilXml.FormataData(dataNascimento) %></DataNascimento>
                   <Sexo><%= sexo %></Sexo>
               </Identificacao>
    End Function

    ''' <summary>
    ''' Pai writes the same five children in the same order as Mae. Only the root element name
    ''' differs.
    ''' </summary>
    Function Pai(ByVal naturalidade As String, ByVal nacionalidade As String, ByVal formacaoAcademica As String, ByVal profissao As String, ByVal situacaoEmprego As String) As XElement
        Return <Pai>
                   <Naturalidade><%= naturalidade %></Naturalidade>
                   <Nacionalidade><%= nacionalidade %></Nacionalidade>
                   <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                   <Profissao><%= profissao %></Profissao>
                   <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
               </Pai>
    End Function

    Function Mae(ByVal naturalidade As String, ByVal nacionalidade As String, ByVal formacaoAcademica As String, ByVal profissao As String, ByVal situacaoEmprego As String) As XElement
        Return <Mae>
                   <Naturalidade><%= naturalidade %></Naturalidade>
                   <Nacionalidade><%= nacionalidade %></Nacionalidade>
                   <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                   <Profissao><%= profissao %></Profissao>
                   <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
               </Mae>
    End Function

    ''' <summary>
    ''' This builds the full guardian element, including identification, NIF and residence. The
    ''' optional identification children are collected in ElementList and embedded right after Nome.
    ''' The residence codes may be defaulted by year, and the postal code is split by
    ''' EncEducacao2122.SplitCP.
    ''' </summary>
    Function EncarregadoEducacao2122(ByVal parentesco As String,
                             ByVal naturalidade As String,
                             ByVal nacionalidade As String,
                             ByVal formacaoAcademica As String,
                             ByVal profissao As String,
                             ByVal situacaoEmprego As String,
                             ByVal nome As String,
                             ByVal tipoBI As String,
                             ByVal digitoControloBI As String,
                             ByVal BI As String,
                             ByVal dataNascimento As Date,
                             ByVal sexo As String,
                             ByVal nif As String,
                             ByVal morada As String,
                             ByVal cpCompleto As String,
                             ByVal codFreguesia As String,
                             ByVal codConcelho As String,
                             ByVal codDistrito As String,
                             ByVal telefone As String,
                             ByVal email As String) As XElement

        Dim uService As New InovarServices.GLOBAL_.UtilService
        Dim ElementList As New List(Of XElement)

        ' From 2019 on, BI and Sexo are always written, even when empty. Before 2019 each is
        ' written only when it has a value. In both branches DataNascimento is left out unless its
        ' year is after 1900, so an unset Date (year 1) adds no element. This date uses the
        ' yyyy-MM-dd format directly rather than UtilXml.FormataData.
        If SharedVars.AnoExportar >= 2019 Then ' a partir do ano 19-20 tudo isto eh Optional
            ElementList.Add(<BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>><%= BI %></BI>)
            If dataNascimento.Year > 1900 Then ElementList.Add(<DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>)
            ElementList.Add(<Sexo><%= sexo %></Sexo>)
        Else
            ' BI needs both a non-empty number and a type that converts to a positive integer. For
            ' example, tipoBI "0" with BI "123" writes no BI element.
            If Not String.IsNullOrEmpty(BI) AndAlso uService.CInteger(tipoBI) > 0 Then ElementList.Add(<BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>><%= BI %></BI>)
            If dataNascimento.Year > 1900 Then ElementList.Add(<DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>)
            If Not String.IsNullOrEmpty(sexo) Then ElementList.Add(<Sexo><%= sexo %></Sexo>)
        End If

        '2022-05-30 removidos os campos nationality e naturality por terem sido mudados da opcional para naoopcional
        '           no schema xsd para 2223
    


        Dim codFregLST As String = codFreguesia
        Dim codConcLST As String = codConcelho
        Dim codDistLST As String = codDistrito
        ' Placeholders apply only when the year is exactly 2018. For example, nif "12345" is
        ' shorter than 9 characters, so it becomes "999999999". Empty parish, municipality and
        ' district codes become zero strings 6, 4 and 2 characters wide. In every other year the
        ' codes pass through unchanged, even when empty.
        If SharedVars.AnoExportar = 2018 Then
            If uService.CInteger(nif) = 0 OrElse nif.Length < 9 Then
                nif = "999999999"
            End If

            codFregLST = If(Not String.IsNullOrEmpty(codFreguesia), codFreguesia, "000000")
            codConcLST = If(Not String.IsNullOrEmpty(codConcelho), codConcelho, "0000")
            codDistLST = If(Not String.IsNullOrEmpty(codDistrito), codDistrito, "00")
        End If

        ' In the output, the first two parts of the triple are trimmed and cut to 4 and 3
        ' characters. The third part is written as returned.
        Dim cpTriple = EncEducacao2122.SplitCP(cpCompleto)

        Dim cpElementList As New List(Of XElement)
        ' An empty parish code is written as an element marked xsi:nil instead of an empty text
        ' element. In 2018 this branch never runs, because the code was already defaulted to
        ' "000000". Concelho and Distrito get no such handling and can come out as empty elements.
        If Not String.IsNullOrEmpty(codFregLST) Then

            cpElementList.Add(<Freguesia><%= codFregLST %></Freguesia>)
         
        Else
            cpElementList.Add(<Freguesia xsi:nil="true"></Freguesia>)
        End If

        ' Naturalidade and Nacionalidade are trimmed here, unlike in the other builders. Telefone
        ' is written as the value returned by CInteger, not the raw string. The child order
        ' follows the literal below, so ElementList sits between Nome and NIF.
        Dim ret = <EncarregadoEducacao>
                      <Parentesco><%= parentesco %></Parentesco>

                      <DadosEE>

                          <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                          <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                          <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                          <Profissao><%= profissao %></Profissao>
                          <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
                          <Nome><%= nome %></Nome>
                          <%= ElementList %>
                          <NIF><%= nif %></NIF>
                          <Contacto>
                              <Residencia>
                                  <Morada><%= morada %></Morada>
                                  <CodigoPostal>
                                      <CP4><%= Left(Trim(cpTriple.Item1), 4) %></CP4>
                                      <CP3><%= Left(Trim(cpTriple.Item2), 3) %></CP3>
                                      <CPLocal><%= cpTriple.Item3 %></CPLocal>
                                  </CodigoPostal>

                                  <%= cpElementList %>
                                  <Concelho><%= codConcLST %></Concelho>
                                  <Distrito><%= codDistLST %></Distrito>

                              </Residencia>
                              <Telefone><%= uService.CInteger(telefone) %></Telefone>
                              <Email><%= email %></Email>
                          </Contacto>

                      </DadosEE>
                  </EncarregadoEducacao>

        Return ret

    End Function

    ''' <summary>
    ''' This overload writes only the guardian's relationship and the five social fields. It has no
    ''' identification, NIF or contact data.
    ''' </summary>
    Function EncarregadoEducacao(ByVal parentesco As String,
                                 ByVal naturalidade As String,
                                 ByVal nacionalidade As String,
                                 ByVal formacaoAcademica As String,
                                 ByVal profissao As String,
                                 ByVal situacaoEmprego As String) As XElement

        Return <EncarregadoEducacao>
                   <Parentesco><%= parentesco %></Parentesco>
                   <DadosEE>
                       <Naturalidade><%= naturalidade %></Naturalidade>
                       <Nacionalidade><%= nacionalidade %></Nacionalidade>
                       <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                       <Profissao><%= profissao %></Profissao>
                       <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
                   </DadosEE>
               </EncarregadoEducacao>
    End Function

    ''' <summary>
    ''' This is the minimal overload, which carries only the relationship to the student.
    ''' </summary>
    Function EncarregadoEducacao(ByVal parentesco As String) As XElement
        Return <EncarregadoEducacao>
                   <Parentesco><%= parentesco %></Parentesco>
               </EncarregadoEducacao>
    End Function

End Class
