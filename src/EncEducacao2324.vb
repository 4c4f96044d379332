' Builds the guardian element EncarregadoEducacao for export through IExportXML. Each constructor
' assembles the whole XElement once and stores it in xml, and ToXML only returns it. The first
' constructor writes a layout with a nested Residencia holding Freguesia, Concelho and Distrito,
' plus Telefone and Email. The second writes a flatter Contacto with ConcelhoResidencia and
' chooses its identity elements by SharedVars.AnoExportar. Both split the free-text postal code
' through SplitCP and cut its parts to four and three characters.
Imports InovarServices
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">

Public Class EncEducacao2324
    Implements IExportXML
    ''' <summary>
    ''' Set once at the end of either constructor, and ToXML returns this same instance.
    ''' </summary>
    Public Property xml As XElement

    Public Sub New(parentesco As String,
                   naturalidade As String, nacionalidade As String,
                   formacaoAcademica As String,
                   profissao As String, situacaoEmprego As String,
                   nome As String, tipoBI As String, digitoControloBI As String, BI As String, dataNascimento As Date, sexo As String, nif As String,
                   morada As String, cpCompleto As String,
                   codFreguesia As String, codConcelho As String, codDistrito As String, telefone As String,
                   email As String)
        Dim svcUtils = New GLOBAL_.UtilService
        Dim infoPessoais As New List(Of XElement)
        ' An empty or missing sex defaults to F, so Sexo is never written empty.
        If String.IsNullOrEmpty(sexo) Then
            sexo = "F"
        End If
        ' Without control digits the DigitosControlo attribute is left out entirely instead of
        ' being written empty.
        If String.IsNullOrEmpty(digitoControloBI) Then
            infoPessoais.Add(
                    <BI Tipo=<%= tipoBI %>>
                        <%= BI %>
                    </BI>
                )
        Else
            infoPessoais.Add(
                <BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>>
                    <%= BI %>
                </BI>
                )
        End If
        ' A Date left at its default (year 1), or any year up to 1900, counts as unknown, and
        ' DataNascimento is then omitted.
        If dataNascimento.Year > 1900 Then
            infoPessoais.Add(<DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>)
        End If
        infoPessoais.Add(<Sexo><%= sexo %></Sexo>)

        Dim cpLocalidade = SplitCP(cpCompleto)
        Dim residencia = New List(Of XElement)
        If Not String.IsNullOrEmpty(codFreguesia) Then
            residencia.Add(<Freguesia><%= codFreguesia %></Freguesia>)
        Else
            ' The xsi prefix resolves through the file-level XML namespace import, so an empty
            ' parish still produces a Freguesia element, marked nil, rather than dropping it.
            residencia.Add(<Freguesia xsi:nil="true"></Freguesia>)
        End If

        ' Profissao and SituacaoEmprego are written as nil whatever the profissao and
        ' situacaoEmprego arguments hold. The infoPessoais and residencia lists expand in place,
        ' keeping BI, DataNascimento, Sexo and then Freguesia in fixed order.
        Dim ee = <EncarregadoEducacao>
                     <Parentesco><%= Parentesco %></Parentesco>
                     <DadosEE>
                         <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                         <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                         <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                         <Profissao xsi:nil="true"></Profissao>
                         <SituacaoEmprego xsi:nil="true"></SituacaoEmprego>
                         <Nome><%= Nome %></Nome>
                         <%= infoPessoais %>
                         <NIF><%= nif %></NIF>
                         <Contacto>
                             <Residencia>
                                 <Morada><%= morada %></Morada>
                                 <CodigoPostal>
                                     <CP4><%= Left(Trim(cpLocalidade.Item1), 4) %></CP4>
                                     <CP3><%= Left(Trim(cpLocalidade.Item2), 3) %></CP3>
                                     <CPLocal><%= cpLocalidade.Item3 %></CPLocal>
                                 </CodigoPostal>
                                 <%= residencia %>
                                 <Concelho><%= codConcelho %></Concelho>
                                 <Distrito><%= codDistrito %></Distrito>
                             </Residencia>
                             <Telefone><%= svcUtils.CInteger(telefone) %></Telefone>
                             <Email><%= email %></Email>
                         </Contacto>
                     </DadosEE>
                 </EncarregadoEducacao>
        xml = ee
    End Sub

    Public Sub New(parentesco As String,
                    naturalidade As String, nacionalidade As String,
                    formacaoAcademica As String,
                    profissao As String, situacaoEmprego As String,
                    nome As String, tipoBI As String, digitoControloBI As String, BI As String, dataNascimento As Date, sexo As String, nif As String,
                    morada As String, cpCompleto As String,
                    codConcelho As String)
        Dim svcUtils = New GLOBAL_.UtilService
        Dim infoPessoais As New List(Of XElement)
        If String.IsNullOrEmpty(sexo) Then
            sexo = "F"
        End If

        ' From export year 2019 on, the document is always written as DocIdent with a
        ' DigitosControlo attribute, even an empty one, and the NIF goes through unchanged.
        If SharedVars.AnoExportar > 2018 Then
            infoPessoais.Add(
                    <DocIdent Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>>
                        <%= BI %>
                    </DocIdent>
                )
            If dataNascimento.Year > 1900 Then
                infoPessoais.Add(<DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>)
            End If
            infoPessoais.Add(<Sexo><%= sexo %></Sexo>)
        Else
            ' Before 2019 the BI element appears only when a number exists and tipoBI converts to
            ' a positive value.
            If Not String.IsNullOrEmpty(BI) AndAlso svcUtils.CInteger(tipoBI) > 0 Then
                infoPessoais.Add(
                        <BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>>
                            <%= BI %>
                        </BI>
                    )
            End If
            If dataNascimento.Year > 1900 Then
                infoPessoais.Add(<DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>)
            End If
            ' sexo was defaulted above, so this test always holds and Sexo is always written.
            If Not String.IsNullOrEmpty(sexo) Then
                infoPessoais.Add(<Sexo><%= sexo %></Sexo>)
            End If
            ' For example, "12345" has only five characters and so becomes the placeholder.
            If svcUtils.CInteger(nif) = 0 OrElse nif.Length < 9 Then  ''Campo obrigatório Xml
                nif = "999999999"
            End If
        End If

        Dim cpLocalidade = SplitCP(cpCompleto)
        ' Unlike the first constructor, Nome and the identity elements come before Naturalidade.
        ' The address sits directly in Contacto, with no Residencia, Freguesia, Distrito, Telefone
        ' or Email.
        Dim ee = <EncarregadoEducacao>
                     <Parentesco><%= parentesco %></Parentesco>
                     <DadosEE>
                         <Nome><%= nome %></Nome>
                         <%= infoPessoais %>
                         <NIF><%= nif %></NIF>
                         <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                         <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                         <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                         <Profissao xsi:nil="true"></Profissao>
                         <SituacaoEmprego xsi:nil="true"></SituacaoEmprego>
                         <Contacto>
                             <Morada><%= morada %></Morada>
                             <CodigoPostal>
                                 <CP4><%= Left(Trim(cpLocalidade.Item1), 4) %></CP4>
                                 <CP3><%= Left(Trim(cpLocalidade.Item2), 3) %></CP3>
                                 <CPLocal><%= cpLocalidade.Item3 %></CPLocal>
                             </CodigoPostal>
                             <ConcelhoResidencia><%= codConcelho %></ConcelhoResidencia>
                         </Contacto>
                     </DadosEE>
                 </EncarregadoEducacao>
        xml = ee
    End Sub

    ''' <summary>
    ''' Parses text such as "1000-001 LISBOA" into the tuple ("1000", "001", "LISBOA"). Parts that
    ''' cannot be found keep the defaults "0000", "000" and empty, so null or empty input yields
    ''' ("0000", "000", "").
    ''' </summary>
    Public Shared Function SplitCP(codigoPostalLocalidade As String) As Tuple(Of String, String, String)
        '243 - 252 SE
        '0243 - 252 IF
        Dim cp4 As String = "0000"
        Dim cp3 As String = "000"
        Dim local As String = ""

        If Not codigoPostalLocalidade Is Nothing AndAlso Not String.IsNullOrEmpty(codigoPostalLocalidade) Then
            Dim mSplit1() As String = codigoPostalLocalidade.Split("-")
            If mSplit1.Length > 0 Then
                ' Take "1000 LISBOA", which has no hyphen. The text is split on spaces instead,
                ' and mSplit1 is replaced, so the Length test below counts words: cp4 is "1000",
                ' the rest "LISBOA" is not numeric, cp3 stays "000" and local becomes "LISBOA".
                If Not IsNumeric(mSplit1(0)) Then
                    mSplit1 = codigoPostalLocalidade.Split(" ")
                    cp4 = If(IsNumeric(mSplit1(0)), mSplit1(0), "0000")
                Else
                    ' cp4 may keep surrounding spaces here, which is why the constructors trim it
                    ' before cutting it to four characters.
                    cp4 = mSplit1(0)
                End If

                If mSplit1.Length > 1 Then
                    ' Removing cp4 leaves the hyphen on the rest, e.g. "-001 LISBOA" or "- 252 IF".
                    ' The leading hyphen and spaces are stripped before the split, giving cp3
                    ' "001".
                    Dim pos2 As String = codigoPostalLocalidade.Replace(cp4, "").Trim.TrimStart("-"c).Trim
                    Dim mLastCheck() As String = pos2.Split(" ")
                    ' When nothing numeric follows the hyphen, the whole remainder becomes the
                    ' locality and cp3 stays "000".
                    If String.IsNullOrEmpty(mLastCheck(0)) OrElse Not IsNumeric(mLastCheck(0)) Then
                        cp3 = "000"
                        local = pos2
                    Else
                        cp3 = mLastCheck(0).Replace("-", "")
                        ' Removing the cp3 text from the remainder leaves just the locality.
                        local = pos2.Replace(mLastCheck(0), "").Trim
                    End If

                End If

            End If
        End If
        Dim dadosCodigoPostalLocal As Tuple(Of String, String, String)
        dadosCodigoPostalLocal = New Tuple(Of String, String, String)(cp4, cp3, local)
        Return dadosCodigoPostalLocal
    End Function

    ''' <summary>
    ''' Returns the element built by whichever constructor ran.
    ''' </summary>
    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
