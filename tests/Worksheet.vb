Imports OfficeOpenXml
Imports SMath.Manager
Imports SMath.Math
Imports XLSXupdate.Functions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A worksheet in a fresh folder beside book.xlsx (Sheet1: A1=1, B1=2, A2=3, B2=4, C1=A1+B1;
''' Sheet2), whose lines go to the plug-in as the host hands them.
''' </summary>
Public Class Worksheet
    Private Shared ReadOnly Plugin As IPlugin = Start()
    Public ReadOnly Store As New Store
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Store.FileName = Path.Combine(Folder, "doc.sm")
        Using package As New ExcelPackage(New FileInfo(Path.Combine(Folder, "book.xlsx")))
            Dim sheet = package.Workbook.Worksheets.Add("Sheet1")
            sheet.Cells("A1").Value = 1.0
            sheet.Cells("B1").Value = 2.0
            sheet.Cells("A2").Value = 3.0
            sheet.Cells("B2").Value = 4.0
            sheet.Cells("C1").Formula = "A1+B1"
            package.Workbook.Worksheets.Add("Sheet2")
            package.Save()
        End Using
    End Sub

    Private Shared Function Start() As IPlugin
        Dim started As New Plugin()
        started.Initialize()
        Return started
    End Function

    Public Function Evaluates(expression As String, ByRef result As Entry) As Boolean
        Return Plugin.TryEvaluateExpression(New Entry(expression), Store, result)
    End Function

    ''' <summary>The result's text, as the host prints it.</summary>
    Public Function Eval(expression As String) As String
        Dim result As Entry = Nothing
        Assert.True(Evaluates(expression, result))
        Return result.ToString()
    End Function

    Public Sub Define(name As String, expression As String)
        Store.Define(name, New Entry(expression))
    End Sub

    ''' <summary>What Sheet1 holds on disk at the address.</summary>
    Public Function Saved(address As String) As Object
        Using package As New ExcelPackage(New FileInfo(Path.Combine(Folder, "book.xlsx")))
            Return package.Workbook.Worksheets("Sheet1").Cells(address).Value
        End Using
    End Function

    ''' <summary>Sets the width of a column of Sheet1 on disk; 0 hides it.</summary>
    Public Sub SetWidth(column As Integer, width As Double)
        Using package As New ExcelPackage(New FileInfo(Path.Combine(Folder, "book.xlsx")))
            package.Workbook.Worksheets("Sheet1").Column(column).Width = width
            package.Save()
        End Using
    End Sub

    ''' <summary>What the plug-in logs to standard error while the action runs.</summary>
    Public Shared Function Logged(action As Action) As String
        Dim original = Console.Error
        Dim log As New StringWriter()
        Console.SetError(log)
        Try
            action()
        Finally
            Console.SetError(original)
        End Try
        Return log.ToString()
    End Function
End Class
