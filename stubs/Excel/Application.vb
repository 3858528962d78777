' Stand-in for Excel, the program that the plug-in automates (Microsoft.Office.Interop.Excel):
' the members the plug-in calls, with the workbooks read, recalculated and written by EPPlus.
Imports System.IO
Imports System.Runtime.InteropServices
Imports OfficeOpenXml

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The running Excel. After Quit it answers no call, as a disconnected Excel.</summary>
    <ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly _workbooks As New Workbooks()
        Private _visible As Boolean
        Private _quit As Boolean

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Running()
                Return _workbooks
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Running()
                Return _visible
            End Get
            Set(value As Boolean)
                Running()
                _visible = value
            End Set
        End Property

        ''' <summary>Drops every workbook without saving.</summary>
        Public Sub Quit()
            Running()
            For Each book In _workbooks.ToArray()
                book.Close(False)
            Next
            _quit = True
        End Sub

        Private Sub Running()
            If _quit Then Throw New COMException("The RPC server is unavailable.")
        End Sub
    End Class

    Public Class Workbooks
        Inherits List(Of Workbook)

        Public Function Open(filename As String) As Workbook
            Dim book As New Workbook(filename, Me)
            Add(book)
            Return book
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly _package As ExcelPackage
        Private ReadOnly _books As Workbooks

        Public ReadOnly Property FullName As String
        Public ReadOnly Property Worksheets As New Sheets

        Friend Sub New(filename As String, books As Workbooks)
            If Not File.Exists(filename) Then Throw New COMException("Excel cannot find " & filename)
            _package = New ExcelPackage(New FileInfo(filename))
            _books = books
            FullName = filename
            For Each sheet In _package.Workbook.Worksheets
                Worksheets.Add(New Worksheet(sheet))
            Next
        End Sub

        Public Sub Save()
            _package.Workbook.Calculate()
            _package.Save()
        End Sub

        ''' <summary>Close(False) drops the changes not saved.</summary>
        Public Sub Close(Optional saveChanges As Boolean = False)
            If saveChanges Then Save()
            _package.Dispose()
            _books.Remove(Me)
        End Sub
    End Class

    ''' <summary>A workbook's sheets, by 1-based number or by name.</summary>
    Public Class Sheets
        Inherits List(Of Worksheet)

        Default Public Shadows ReadOnly Property Item(index As Object) As Worksheet
            Get
                If Not TypeOf index Is String Then Return MyBase.Item(CInt(index) - 1)
                For Each sheet In Me
                    If sheet.Name = CStr(index) Then Return sheet
                Next
                Throw New COMException("No sheet named " & CStr(index))
            End Get
        End Property
    End Class

    Public Class Worksheet
        Private ReadOnly _sheet As ExcelWorksheet

        Friend Sub New(sheet As ExcelWorksheet)
            _sheet = sheet
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _sheet.Name
            End Get
        End Property

        ''' <summary>A range by its address, such as "B2" or "A1:C3".</summary>
        Public Function Range(address As String) As Range
            Dim cells As New ExcelAddress(address)
            Return New Range(_sheet, cells.Start.Row, cells.Start.Column, cells.End.Row, cells.End.Column)
        End Function

        ''' <summary>Every cell of the sheet; Cells(row, column) is one of them.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(_sheet, 1, 1, ExcelPackage.MaxRows, ExcelPackage.MaxColumns)
            End Get
        End Property
    End Class

End Namespace
