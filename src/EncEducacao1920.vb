' Builds an EncarregadoEducacao XML element once, in the constructor, and ToXML hands back that
' same stored element. The BI, birth date and sex elements are gathered into a list first.
' Depending on AnoExportar, they are either all included or each filtered on its own, and the list
' is then spliced between Nome and NIF. Address and contact data always follow in a fixed order.
Imports System.Xml.Linq
Imports InovarServices.GLOBAL_

Public Class EncEducacao1920
    Implements IExportXML

    Public Property xml As XElement

    Sub New(parentesco As String, naturalidade As String, nacionalidade As String, formacaoAcademica As String, profissao As String, situacaoEmprego As String, nome As String, tipoBI As String, digitoControloBI As String, BI As String, dataNascimento As Date, sexo As String, nif As String, morada As String,
            cpCompleto As String, codFreguesia As String, codConcelho As String, codDistrito As String, telefone As String, email As String)

        Dim util As New UtilService

        Dim childs As New List(Of XElement)
        ' An empty or missing sexo becomes "F" before either branch runs, so a Sexo element is
        ' written in both branches.
        If String.IsNullOrEmpty(sexo) Then sexo = "F"
        ' For AnoExportar after 2018, the identity elements are written unconditionally and the
        ' NIF is passed through as given.
        If AnoExportar > 2018 Then
            childs.Add(<BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>><%= BI %></BI>)
            childs.Add(<DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>)
            childs.Add(<Sexo><%= sexo %></Sexo>)
        Else
            ' For earlier years, each identity element is added only when it holds usable data. BI
            ' needs text and a tipoBI that CInteger turns into a positive number.
            If Not String.IsNullOrEmpty(BI) AndAlso util.CInteger(tipoBI) > 0 Then
                childs.Add(<BI Tipo=<%= tipoBI %> DigitosControlo=<%= digitoControloBI %>><%= BI %></BI>)
            End If
            ' This skips placeholder dates: an unset Date (year 1) fails the test, while
            ' 1985-03-07 is written as "1985-03-07".
            If dataNascimento.Year > 1900 Then
                childs.Add(<DataNascimento><%= dataNascimento.ToString("yyyy-MM-dd") %></DataNascimento>)
            End If
            If Not String.IsNullOrEmpty(sexo) Then
                childs.Add(<Sexo><%= sexo %></Sexo>)
            End If

            ' For these earlier years, a NIF that converts to zero or is shorter than nine
            ' characters, such as "12345", is replaced by the fixed value 999999999.
            If util.CInteger(nif) = 0 OrElse nif.Length < 9 Then
                nif = "999999999"
            End If
        End If

        ' Embedding childs inserts its elements in the order they were added, and an empty list
        ' adds nothing. Telefone goes through CInteger rather than being written as the raw
        ' string.
        xml =
<EncarregadoEducacao>
    <Parentesco><%= parentesco %></Parentesco>
    <DadosEE>
        <Naturalidade><%= Trim(naturalidade) %></Naturalidade>
        <Nacionalidade><%= Trim(nacionalidade) %></Nacionalidade>
        <FormacaoAcademica><%= formacaoAcademica %></FormacaoAcademica>
        <Profissao><%= profissao %></Profissao>
        <SituacaoEmprego><%= situacaoEmprego %></SituacaoEmprego>
        <Nome><%= nome %></Nome>
        <%= childs %>
        <NIF><%= nif %></NIF>
        <Contacto>
            <Residencia>
                <Morada><%= morada %></Morada>
                <CodigoPostal><%= cpCompleto %></CodigoPostal>
                <Freguesia><%= codFreguesia %></Freguesia>
                <Concelho><%= codConcelho %></Concelho>
                <Distrito><%= codDistrito %></Distrito>
            </Residencia>
            <Telefone><%= util.CInteger(telefone) %></Telefone>
            <Email><%= email %></Email>
        </Contacto>
    </DadosEE>
</EncarregadoEducacao>

    End Sub

    Public Function ToXML() As XElement Implements IExportXML.ToXML
        Return xml
    End Function

End Class
