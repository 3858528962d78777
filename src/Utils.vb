Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Microsoft.Office.Interop.Excel
Imports SMath.Manager
Imports SMath.Math.Numeric

''' <summary>
''' How every function reaches Excel, which Globals.Excel holds.
''' </summary>
Public Module Utils

    ''' <summary>
    ''' The workbook of the path, opened in Excel unless it is open already; Excel is started
    ''' when none runs. Nothing when Excel can't open the file.
    ''' </summary>
    Public Function OpenWorkbook(path As String) As Workbook
        If Globals.Excel IsNot Nothing Then
            Try
                Dim count = Globals.Excel.Workbooks.Count
            Catch ex As Exception
                ' Excel has quit.
                Globals.Excel = Nothing
            End Try
        End If
        If Globals.Excel Is Nothing Then
            Globals.Excel = CreateObject("Excel.Application")
            ExcelShow()
        End If
        Dim fullName As String = IO.Path.GetFullPath(path)
        For Each book As Workbook In Globals.Excel.Workbooks
            If String.Equals(book.FullName, fullName, StringComparison.OrdinalIgnoreCase) Then Return book
        Next
        Try
            Return Globals.Excel.Workbooks.Open(fullName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function OpenWorksheet(path As String, sheet As String) As Worksheet
        Return OpenWorkbook(path).Worksheets(sheet)
    End Function

    ''' <summary>Shows or hides the running Excel as Globals.Visible says; it starts none.</summary>
    Public Sub ExcelShow()
        If Globals.Excel IsNot Nothing Then Globals.Excel.Visible = Globals.Visible
    End Sub

    ''' <summary>One cell's number or "text", or mat(...) row by row for several; an empty cell is 0.</summary>
    <Extension>
    Public Function ToEntry(range As Range) As Entry
        Dim value = range.Value
        Dim cells = TryCast(value, Object(,))
        If cells Is Nothing Then Return New Entry(ToExpression(value))
        Dim items As List(Of String) = cells.Cast(Of Object)().ToList().ConvertAll(AddressOf ToExpression)
        Return New Entry("mat(" & String.Join(",", items) & "," & cells.GetLength(0) & "," & cells.GetLength(1) & ")")
    End Function

    Private Function ToExpression(value As Object) As String
        If value Is Nothing Then Return "0"
        If TypeOf value Is String Then Return """" & value & """"
        Return CDbl(value).ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The value as a 1x1 array for Range.Formula: a number as Double, a text without its quotes.</summary>
    <Extension>
    Public Function ToCell(value As TNumber) As Object(,)
        Return New Object(,) {{CellValue(value)}}
    End Function

    <Extension>
    Public Function ToCell(value As TMatrix) As Object(,)
        Dim cells(value.Elements.GetLength(0) - 1, value.Elements.GetLength(1) - 1) As Object
        For r As Integer = 0 To cells.GetLength(0) - 1
            For c As Integer = 0 To cells.GetLength(1) - 1
                cells(r, c) = CellValue(value.Elements(r, c))
            Next
        Next
        Return cells
    End Function

    Private Function CellValue(value As TNumber) As Object
        Dim number = TryCast(value.obj, TDouble)
        If number IsNot Nothing AndAlso number.isText Then Return TermsConverter.DecodeText(number.Text).Trim(""""c)
        Return value.obj.ToDouble()
    End Function

End Module
