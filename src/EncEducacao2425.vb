' Builds one EncarregadoEducacao XML element from a guardian's identity, birth, tax and contact
' data when the object is constructed, and stores it in the xml property, which ToXML then
' returns. The two constructors produce different layouts. The longer one nests the address under
' Residencia with Freguesia, Distrito, Telefone and Email. The shorter one picks DocIdent or BI by
' SharedVars.AnoExportar and puts ConcelhoResidencia directly under Contacto. Both call the shared
' SplitCP to break a combined postal-code-and-locality string into CP4, CP3 and CPLocal.
Imports InovarMais.Core
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">

Public Class EncEducacao2425
    Implements IExportXML


    ''' <summary>
    ''' Filled by whichever constructor ran; because the setter is public, ToXML returns whatever
    ''' was last assigned here.
    ''' </summary>
    Public Property xml As XElement
#Region "Construtor(es)"
    Public Sub New(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String, nome As String,
                   tipoBI As String, digitoControloBI As String, BI As String, dataNascimento As Date, sexo As String,
                   nif As String, morada As String, cpCompleto As String, codFreguesia As String,
                   codConcelho As String, codDistrito As String, telefone As String, email As String)

        Dim oUtilService As New InovarServices.GLOBAL_.UtilService
        Dim oContentList As New List(Of XElement)

        ' A null or empty sexo becomes "F", so the Sexo element written below is never empty.
        If String.IsNullOrEmpty(sexo) Then
            sexo = "F"
        End If
        ' The DigitosControlo attribute is left off entirely when no check digit is given, rather
        ' than written empty.
        If String.IsNullOrEmpty(digitoControloBI) Then
            oContentList.Add(
            <BI Tipo=<%= tipoBI %>><%= BI %></BI>
        )
        Else
            oContentList.Add(
            <BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>><%= BI %></BI>
        )
        End If
        ' Years up to 1900 drop DataNascimento altogether; an unset Date (year 1) is therefore
        ' omitted instead of written as 0001-01-01.
        If dataNascimento.Year > 1900 Then
            oContentList.Add(
            <DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>
        )
        End If
        oContentList.Add(
        <Sexo><%= sexo %></Sexo>
    )
        ' An empty or Nothing cpCompleto yields "0000", "000" and an empty locality, so the
        ' CodigoPostal children are always present.
        Dim oCP As Tuple(Of String, String, String) = SplitCP(cpCompleto)
        Dim oFreguesiaList As New List(Of XElement)
        If Not String.IsNullOrEmpty(codFreguesia) Then
            oFreguesiaList.Add(
        <Freguesia><%= codFreguesia %></Freguesia>
    )
        Else
            ' With no parish code the Freguesia element is still emitted, marked xsi:nil, so the
            ' element order stays fixed.
            oFreguesiaList.Add(<Freguesia xsi:nil="true"></Freguesia>)
        End If

        ' The identity list lands between Nome and NIF in the order BI, DataNascimento, Sexo. Left
        ' truncates the postal parts, so a CP4 of "47001" is written as "4700". Telefone is first
        ' converted with CInteger.
        xml =
        <EncarregadoEducacao>
            <Parentesco><%= parentesco %></Parentesco>
            <DadosEE>
                <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                <Profissao xsi:nil="true"/>
                <SituacaoEmprego xsi:nil="true"/>
                <Nome><%= nome %></Nome>
                <%= oContentList %>
                <NIF><%= nif %></NIF>
                <Contacto>
                    <Residencia>
                        <Morada><%= morada %></Morada>
                        <CodigoPostal>
                            <CP4><%= Left(Trim(oCP.Item1), 4) %></CP4>
                            <CP3><%= Left(Trim(oCP.Item2), 3) %></CP3>
                            <CPLocal><%= oCP.Item3 %></CPLocal>
                        </CodigoPostal>
                        <%= oFreguesiaList %>
                        <Concelho><%= codConcelho %></Concelho>
                        <Distrito><%= codDistrito %></Distrito>
                    </Residencia>
                    <Telefone><%= oUtilService.CInteger(telefone) %></Telefone>
                    <Email><%= email %></Email>
                </Contacto>
            </DadosEE>
        </EncarregadoEducacao>

    End Sub
    ''' <summary>
    ''' Versão para Anos 2018/19 em diante
    ''' </summary>
    ''' <param name="parentesco"></param>
    ''' <param name="naturalidade"></param>
    ''' <param name="nacionalidade"></param>
    ''' <param name="formacaoAcademica"></param>
    ''' <param name="profissao"></param>
    ''' <param name="situacaoEmprego"></param>
    ''' <param name="nome"></param>
    ''' <param name="tipoBI"></param>
    ''' <param name="digitoControloBI"></param>
    ''' <param name="BI"></param>
    ''' <param name="dataNascimento"></param>
    ''' <param name="sexo"></param>
    ''' <param name="nif"></param>
    ''' <param name="morada"></param>
    ''' <param name="cpCompleto"></param>
    ''' <param name="codConcelho"></param>
    Public Sub New(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String, nome As String,
                    tipoBI As String, digitoControloBI As String, BI As String, dataNascimento As Date, sexo As String,
                   nif As String, morada As String, cpCompleto As String,
                   codConcelho As String)

        Dim oUtilService As New InovarServices.GLOBAL_.UtilService
        Dim oContentList As New List(Of XElement)

        If String.IsNullOrEmpty(sexo) Then
            sexo = "F"
        End If
        ' From 2019 on, identity goes in DocIdent and always carries a DigitosControlo attribute,
        ' even an empty one. Earlier years use BI and write it only when a number exists and
        ' tipoBI converts to a positive integer.
        If SharedVars.AnoExportar > 2018 Then
            oContentList.Add(
            <DocIdent Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>><%= BI %></DocIdent>
            )
            If dataNascimento.Year > 1900 Then
                oContentList.Add(
                <DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>
            )
            End If
        ' In the 2019+ branch Sexo is always added; sexo was already defaulted above.
        oContentList.Add(
            <Sexo><%= sexo %></Sexo>
        )
        Else
            If Not String.IsNullOrEmpty(BI) AndAlso oUtilService.CInteger(tipoBI) > 0 Then
                oContentList.Add(
                <BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>><%= BI %></BI>
            )
            End If
            If dataNascimento.Year > 1900 Then
                oContentList.Add(
                <DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>
            )
            End If
            If Not String.IsNullOrEmpty(sexo) Then
                oContentList.Add(
                <Sexo><%= sexo %></Sexo>
            )
            End If

            ' Only for pre-2019 exports, a NIF that converts to 0 or has fewer than 9 characters,
            ' such as "12345", is replaced by "999999999".
            If oUtilService.CInteger(nif) = 0 OrElse nif.Length < 9 Then nif = "999999999"

        End If
        Dim oCP As Tuple(Of String, String, String) = SplitCP(cpCompleto)


        ' Element order differs from the other constructor: Nome, identity, NIF, then Naturalidade
        ' onward, with the address fields directly under Contacto.
        xml =
        <EncarregadoEducacao>
            <Parentesco><%= parentesco %></Parentesco>
            <DadosEE>
                <Nome><%= nome %></Nome>
                <%= oContentList %>
                <NIF><%= nif %></NIF>
                <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
                <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
                <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
                <Profissao xsi:nil="true"/>
                <SituacaoEmprego xsi:nil="true"/>
                <Contacto>
                    <Morada><%= morada %></Morada>
                    <CodigoPostal>
                        <CP4><%= Left(Trim(oCP.Item1), 4) %></CP4>
                        <CP3><%= Left(Trim(oCP.Item2), 3) %></CP3>
                        <CPLocal><%= oCP.Item3 %></CPLocal>
                    </CodigoPostal>
                    <ConcelhoResidencia><%= codConcelho %></ConcelhoResidencia>

                </Contacto>
            </DadosEE>
        </EncarregadoEducacao>

    End Sub

#End Region

#Region "Função(ões)/Método(s)"
    ''' <summary>
    ''' Returns (CP4, CP3, locality), defaulting to "0000", "000" and "" for any part that cannot be
    ''' found.
    ''' </summary>
    Public Shared Function SplitCP(codigoPostalLocalidade As String) As Tuple(Of String, String, String)
        Dim cp4 As String = "0000"
        Dim cp3 As String = "000"
        Dim cpLocal As String = ""
        If codigoPostalLocalidade IsNot Nothing AndAlso Not String.IsNullOrEmpty(codigoPostalLocalidade) Then
            Dim cp() As String = codigoPostalLocalidade.Split("-"c)
            If cp.Length > 0 Then
                ' When the text before the first dash is not numeric, the whole string is re-split
                ' on spaces. For "4700 Braga" this gives "4700" and "Braga", so cp4 is "4700".
                If Not IsNumeric(cp(0)) Then
                    cp = codigoPostalLocalidade.Split(" "c)
                    cp4 = If(IsNumeric(cp(0)), cp(0), "0000")
                Else
                    cp4 = cp(0)
                End If

                ' A single piece such as "4700" leaves cp3 at "000" and the locality empty.
                If cp.Length > 1 Then
                    ' Example: "4700-123 Braga" splits on "-" into "4700" and "123 Braga", so cp4
                    ' is "4700". Removing cp4 and the leading dash and spaces leaves "123 Braga",
                    ' so cp3 is "123" and cpLocal is "Braga"; "4700 - 123 Braga" gives the same.
                    Dim ssSemCP4 As String = codigoPostalLocalidade.Replace(cp4, "").Trim().TrimStart("-"c).Trim()
                    Dim seperados() As String = ssSemCP4.Split(" "c)
                    If String.IsNullOrEmpty(seperados(0)) Then
                        cp3 = "000"
                        cpLocal = ssSemCP4
                    ElseIf Not IsNumeric(seperados(0)) Then
                        cp3 = "000"
                        cpLocal = ssSemCP4
                    Else
                        ' Any dash still attached to the three-digit part is stripped here.
                        cp3 = seperados(0).Replace("-", "")
                        ' Replace removes every occurrence of the cp3 text from the remainder, not
                        ' only the leading one, before trimming to get the locality.
                        cpLocal = ssSemCP4.Replace(seperados(0), "").Trim()
                    End If
                End If

            End If
        End If
        Return New Tuple(Of String, String, String)(cp4, cp3, cpLocal)
    End Function
#End Region
    ''' <summary>
    ''' Returns the element held in xml as is; nothing is rebuilt on each call.
    ''' </summary>
    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function
End Class
