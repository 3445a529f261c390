' Stand-in for the spreadsheet program reached by CreateObject("Excel.Application"): the
' application with its open workbooks, their sheets and cells, with only the members the plug-in
' calls. A workbook file is an XML spreadsheet (one Worksheet element per sheet, rows and cells
' with their indexes). The stand-in has no window in which the user would save a workbook, so a
' workbook that has a file writes it again whenever one of its cells changes. It holds no macros:
' Run finds the open workbook that the macro name starts with, as the program does, and runs
' nothing in it.
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

<ProgId("Excel.Application")>
Public Class Application

    Public Property Visible() As Boolean
    Public ReadOnly Property Workbooks() As New Workbooks()

    ''' <summary>Runs a macro named "workbook!module.macro"; the workbook must be open.</summary>
    Public Function Run(ByVal Macro As String) As Object
        Dim book = Macro.Split("!"c)(0).Trim("'"c)
        If Not Workbooks.Items.Any(Function(w) String.Equals(w.Name, book, StringComparison.OrdinalIgnoreCase)) Then
            Throw New COMException("Cannot run the macro '" & Macro & "'. The macro may not be available in this workbook.")
        End If
        Return Nothing
    End Function

End Class

Public Class Workbooks

    Friend ReadOnly Items As New List(Of Workbook)

    ''' <summary>Opens a workbook file.</summary>
    Public Function Open(ByVal Filename As String) As Workbook
        Dim book As New Workbook()
        Dim ss As XNamespace = Workbook.Ss
        For Each sheet In XDocument.Load(Workbook.Local(Filename)).Root.Elements(ss + "Worksheet")
            Dim ws As New Worksheet(book, CStr(sheet.Attribute(ss + "Name")))
            Dim r As Integer = 0
            For Each row In sheet.Elements(ss + "Table").Elements(ss + "Row")
                r = If(row.Attribute(ss + "Index") Is Nothing, r + 1, CInt(row.Attribute(ss + "Index")))
                Dim c As Integer = 0
                For Each cell In row.Elements(ss + "Cell")
                    c = If(cell.Attribute(ss + "Index") Is Nothing, c + 1, CInt(cell.Attribute(ss + "Index")))
                    ws.Values((r, c)) = CStr(cell.Element(ss + "Data"))
                Next
            Next
            book.Sheets.List.Add(ws)
        Next
        book.FullName = Filename
        Items.Add(book)
        Return book
    End Function

End Class

Public Class Workbook

    Friend Shared ReadOnly Ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
    Public ReadOnly Property Sheets() As New Sheets()
    Friend Property FullName() As String

    Friend ReadOnly Property Name() As String
        Get
            Return FullName.Substring(FullName.LastIndexOfAny({"\"c, "/"c}) + 1)
        End Get
    End Property

    ''' <summary>Writes the workbook to a file, which becomes its own.</summary>
    Public Sub SaveAs(ByVal Filename As String)
        FullName = Filename
        Save()
    End Sub

    Friend Sub Save()
        Dim root As New XElement(Ss + "Workbook", New XAttribute(XNamespace.Xmlns + "ss", Ss.NamespaceName))
        For Each sheet In Sheets.List
            Dim table As New XElement(Ss + "Table")
            For Each row In sheet.Values.Keys.GroupBy(Function(k) k.Item1).OrderBy(Function(g) g.Key)
                table.Add(New XElement(Ss + "Row", New XAttribute(Ss + "Index", row.Key),
                    row.OrderBy(Function(k) k.Item2).Select(Function(k) New XElement(Ss + "Cell", New XAttribute(Ss + "Index", k.Item2),
                        New XElement(Ss + "Data", New XAttribute(Ss + "Type", If(Double.TryParse(sheet.Values(k), Nothing), "Number", "String")), sheet.Values(k))))))
            Next
            root.Add(New XElement(Ss + "Worksheet", New XAttribute(Ss + "Name", sheet.Name), table))
        Next
        root.Save(Local(FullName))
    End Sub

    ''' <summary>The program's paths use backslashes.</summary>
    Friend Shared Function Local(ByVal path As String) As String
        Return path.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

End Class

Public Class Sheets

    Friend ReadOnly List As New List(Of Worksheet)

    Public ReadOnly Property Item(ByVal Index As String) As Worksheet
        Get
            Dim found = List.FirstOrDefault(Function(s) String.Equals(s.Name, Index, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then Throw New COMException("Subscript out of range")
            Return found
        End Get
    End Property

End Class

Public Class Worksheet

    Private ReadOnly m_book As Workbook
    Friend ReadOnly Property Name() As String
    Friend ReadOnly Values As New Dictionary(Of (Integer, Integer), String)

    Friend Sub New(ByVal book As Workbook, ByVal name As String)
        m_book = book
        Me.Name = name
    End Sub

    Public Sub Activate()
    End Sub

    ''' <summary>Sets the text of the cell in a row and column, counted from 1.</summary>
    Public WriteOnly Property Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Object
        Set(ByVal value As Object)
            Values((RowIndex, ColumnIndex)) = CStr(value)
            If m_book.FullName IsNot Nothing Then m_book.Save()
        End Set
    End Property

End Class
