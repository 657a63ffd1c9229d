Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace Cylaza.Mediware.CAS.Domain.Common
    ''' <summary>One column of a print table: its key, header text, visibility and cell styles.</summary>
    Public Class PrintField
        Public Property Id As String = ""
        Public Property Title As String = ""
        Public Property Visible As Boolean = True
        Public Property HeaderStyle As String = ""
        Public Property ItemStyle As String = ""
        Public Property FooterStyle As String = ""
    End Class

    ''' <summary>The column settings of one table that a print builds: styles and fields in order.</summary>
    Public Class PrintTable
        Public Property TableStyle As String = ""
        Public Property HeaderRowStyle As String = ""
        Public Property HeaderDefaultCellStyle As String = ""
        Public Property ItemRowStyle As String = ""
        Public Property ItemDefaultCellStyle As String = ""
        Public Property FooterRowStyle As String = ""
        Public Property FooterDefaultCellStyle As String = ""
        Public Property Fields As New List(Of PrintField)
    End Class

    ''' <summary>
    ''' The print tables that a template defines, keyed by their placeholder. A template defines a
    ''' table inside an HTML comment, which the printed page does not show:
    ''' &lt;!--&lt;PrintTable Name="Item List" TableStyle="..." ...&gt;&lt;Field Id="Sl#" Title="Sl" Visible="true" ItemStyle="..."/&gt;...&lt;/PrintTable&gt;--&gt;
    ''' and the table is printed where its placeholder [Item List] stands.
    ''' </summary>
    Public Class PrintTableList
        Private ReadOnly _tables As New Dictionary(Of String, PrintTable)

        Public Function GetPrintTable(ByVal key As String) As PrintTable
            Dim table As PrintTable = Nothing
            _tables.TryGetValue(key, table)
            Return table
        End Function

        Friend Shared Function Parse(ByVal html As String) As PrintTableList
            Dim list As New PrintTableList()
            For Each m As Match In Regex.Matches(html, "<!--\s*(<PrintTable\b.*?</PrintTable>)\s*-->", RegexOptions.Singleline)
                Dim el As XElement = XElement.Parse(m.Groups(1).Value)
                Dim table As New PrintTable With {
                    .TableStyle = Attr(el, "TableStyle"), .HeaderRowStyle = Attr(el, "HeaderRowStyle"),
                    .HeaderDefaultCellStyle = Attr(el, "HeaderDefaultCellStyle"), .ItemRowStyle = Attr(el, "ItemRowStyle"),
                    .ItemDefaultCellStyle = Attr(el, "ItemDefaultCellStyle"), .FooterRowStyle = Attr(el, "FooterRowStyle"),
                    .FooterDefaultCellStyle = Attr(el, "FooterDefaultCellStyle")}
                For Each f As XElement In el.Elements("Field")
                    table.Fields.Add(New PrintField With {
                        .Id = Attr(f, "Id"), .Title = Attr(f, "Title"), .Visible = Attr(f, "Visible").ToLower() <> "false",
                        .HeaderStyle = Attr(f, "HeaderStyle"), .ItemStyle = Attr(f, "ItemStyle"), .FooterStyle = Attr(f, "FooterStyle")})
                Next
                list._tables("[" & Attr(el, "Name") & "]") = table
            Next
            Return list
        End Function

        Private Shared Function Attr(ByVal el As XElement, ByVal name As String) As String
            Return If(el.Attribute(name)?.Value, "")
        End Function
    End Class
End Namespace
