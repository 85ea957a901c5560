' Stand-in for the host program's format definition: a DataSet with one EddTable per section of
' the format's XSD, its keys and relations, and the package (host database) it maps into. It
' attaches a custom handler and loads an EDD folder the way the host does.
Namespace EarthSoft.EDP
    Public Class EddFormatDefinition
        Inherits DataSet

        Public ReadOnly Package As EddPackage
        Public ReadOnly Schema As XmlSchema
        Public CommentIndicator() As String = {"#"}

        ' Sections are the elements of the schema's root element, their columns the elements of
        ' each section; an xs:key is a section's primary key, an xs:keyref a relation that adds
        ' no constraint (it refers to an xs:unique, which is not enforced either).
        Public Sub New(xsdPath As String, package As EddPackage)
            Me.Package = package
            Dim schemas As New XmlSchemaSet()
            Schema = schemas.Add(Nothing, xsdPath)
            schemas.Compile()
            For Each root As XmlSchemaElement In Schema.Elements.Values
                For Each section As XmlSchemaElement In Items(root)
                    Dim table As New EddTable(section.Name)
                    For Each field As XmlSchemaElement In Items(section)
                        table.Columns.Add(New EddColumn(field.Name))
                    Next
                    Tables.Add(table)
                Next
                For Each constraint As XmlSchemaIdentityConstraint In root.Constraints
                    If TypeOf constraint Is XmlSchemaKey Then
                        Dim key As DataColumn() = Columns(constraint)
                        key(0).Table.PrimaryKey = key
                    ElseIf TypeOf constraint Is XmlSchemaKeyref Then
                        Dim refer As String = DirectCast(constraint, XmlSchemaKeyref).Refer.Name
                        For Each parent As XmlSchemaIdentityConstraint In root.Constraints
                            If parent.Name = refer Then Relations.Add(New EddRelation(constraint.Name, Columns(parent), Columns(constraint)))
                        Next
                    End If
                Next
            Next
        End Sub

        Private Shared Function Items(element As XmlSchemaElement) As XmlSchemaObjectCollection
            Return DirectCast(DirectCast(element.ElementSchemaType, XmlSchemaComplexType).ContentTypeParticle, XmlSchemaGroupBase).Items
        End Function

        Private Function Columns(constraint As XmlSchemaIdentityConstraint) As DataColumn()
            Dim table As DataTable = Tables(constraint.Selector.XPath.Substring(constraint.Selector.XPath.LastIndexOf("/"c) + 1))
            Dim result As New List(Of DataColumn)
            For Each field As XmlSchemaXPath In constraint.Fields
                result.Add(table.Columns(field.XPath))
            Next
            Return result.ToArray()
        End Function

        ' As the host does: the handler gets a new error list, then binds itself to the format.
        Public Sub Attach(handler As EddCustomHandler)
            handler.Err = New EddError()
            handler.AddDataHandlers(Me)
        End Sub

        ' Loads an EDD folder: one tab-separated <section>.txt per section, values in the
        ' format's column order, every line a row. Then every value of every row is set again,
        ' so that each check runs over the complete data.
        Public Sub LoadEdd(folder As String)
            Dim loaded As New List(Of EddTable)
            For Each table As EddTable In Tables
                Dim file As String = Path.Combine(folder, table.TableName & ".txt")
                If Not IO.File.Exists(file) Then Continue For
                For Each line As String In IO.File.ReadAllLines(file)
                    Dim values(table.Columns.Count - 1) As Object
                    Dim texts() As String = line.Split(ControlChars.Tab)
                    For i As Integer = 0 To values.Length - 1
                        values(i) = If(i < texts.Length AndAlso texts(i) <> String.Empty, CObj(texts(i)), DBNull.Value)
                    Next
                    table.Rows.Add(values)
                Next
                table.RaiseAfterDataLoad()
                loaded.Add(table)
            Next
            For Each table As EddTable In loaded
                For Each row As DataRow In table.Rows
                    For Each column As DataColumn In table.Columns
                        row(column) = row(column)
                    Next
                Next
            Next
        End Sub

        Public Function IsCommentRow(row As DataRow) As Boolean
            For Each indicator As String In CommentIndicator
                If row(0).ToString().StartsWith(indicator) Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class EddTable
        Inherits DataTable

        Public Event AfterDataLoad(table As EddTable)

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Friend Sub RaiseAfterDataLoad()
            RaiseEvent AfterDataLoad(Me)
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        ' The rows a value of this column may be chosen from, where the format gives a list.
        Public Lookup As DataView

        Public Sub New(name As String)
            MyBase.New(name, GetType(String))
        End Sub
    End Class

    Public Class EddRelation
        Inherits DataRelation

        Public Sub New(name As String, parentColumns As DataColumn(), childColumns As DataColumn())
            MyBase.New(name, parentColumns, childColumns, False)
        End Sub

        Public Function GetParentRow(row As DataRow) As DataRow
            Return row.GetParentRow(Me)
        End Function
    End Class
End Namespace
