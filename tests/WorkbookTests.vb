Imports Microsoft.Office.Interop.Excel
Imports XLSXupdate.Functions

''' <summary>Jobs 3 to 14: reading and writing cells, saving, closing and quitting.</summary>
Public Class WorkbookTests

    <Fact>
    Public Sub Link_reads_a_range()
        ' The elements come row by row (1, 2 then 3, 4), followed by the row count and the column
        ' count.
        Assert.Equal("mat(1,2,3,4,2,2)", New Worksheet().Eval("excel(""[book.xlsx]Sheet1!A1:B2"")"))
    End Sub

    <Fact>
    Public Sub Link_writes_and_saves_and_quits_as_the_excel_setting_says()
        Dim sheet As New Worksheet()
        ' A 2 x 2 value written at A1 fills A1:B2 from that corner; the call gives 1.
        Assert.Equal("1", sheet.Eval("excel(mat(5,6,7,8,2,2),""[book.xlsx]Sheet1!A1"")"))
        ' C1 holds A1+B1, so it is recalculated to 5 + 6 = 11. Empty C2 reads as 0. The last two
        ' numbers are 2 rows and 3 columns.
        Assert.Equal("mat(5,6,11,7,8,0,2,3)", sheet.Eval("excel(""[book.xlsx]Sheet1!A1:C2"")"))
        ' With the default save:no, the file on disk still holds the original 1.
        Assert.Equal(1.0, sheet.Saved("A1"))
        sheet.Define("excel", """save:yes,quit:yes""")
        ' Saving writes the whole workbook, so the earlier, unsaved A1 = 5 reaches disk along with
        ' B2 = 9.
        Assert.Equal("1", sheet.Eval("excel(9,""[book.xlsx]Sheet1!B2"")"))
        Assert.Equal(9.0, sheet.Saved("B2"))
        Assert.Equal(5.0, sheet.Saved("A1"))
        ' With quit:yes, Excel has quit, and its old COM reference no longer answers.
        Assert.ThrowsAny(Of Exception)(Function() Globals.Excel.Workbooks)
    End Sub

    <Fact>
    Public Sub Show_and_hide_Excel()
        Dim sheet As New Worksheet()
        ' Reading a cell first starts Excel, so Globals.Excel exists before hide and show.
        sheet.Eval("excel(""[book.xlsx]Sheet1!A1"")")
        Assert.Equal("1", sheet.Eval("excel(""hide"")"))
        Assert.False(Globals.Excel.Visible)
        Assert.Equal("1", sheet.Eval("excel(""show"")"))
        Assert.True(Globals.Excel.Visible)
    End Sub

    <Fact>
    Public Sub Quit_and_close_drop_unsaved_writes()
        Dim sheet As New Worksheet()
        Assert.Equal("1", sheet.Eval("excel_IN(""no"",""book.xlsx"",""Sheet1"",""A2"",9)"))
        ' Quitting without saving drops the unsaved A2 = 9, and the next read opens the file again
        ' and gets 3.
        Assert.Equal("1", sheet.Eval("excel(""quit"")"))
        Assert.Equal("3", sheet.Eval("excel_OUT(""book.xlsx"",""Sheet1"",""A2"")"))
        sheet.Eval("excel_IN(""no"",""book.xlsx"",""Sheet1"",""A2"",9)")
        ' close: does the same for one workbook.
        Assert.Equal("1", sheet.Eval("excel(""close:book.xlsx"")"))
        Assert.Equal("3", sheet.Eval("excel_OUT(""book.xlsx"",""Sheet1"",""A2"")"))
    End Sub

    <Fact>
    Public Sub Excel_IN_writes_and_saves_on_request()
        Dim sheet As New Worksheet()
        ' "YES" is accepted in any case. The one-row, two-column matrix is written from A2 across
        ' to B2. The text is stored without its quotes.
        Assert.Equal("1", sheet.Eval("excel_IN(""YES"",""book.xlsx"",""Sheet1"",""A2"",mat(9,""x"",1,2))"))
        Assert.Equal(9.0, sheet.Saved("A2"))
        Assert.Equal("x", sheet.Saved("B2"))
    End Sub

    <Fact>
    Public Sub Excel_OUT_reads_a_range_or_a_cell()
        Dim sheet As New Worksheet()
        Assert.Equal("mat(1,2,3,4,2,2)", sheet.Eval("excel_OUT(""book.xlsx"",""Sheet1"",""A1:B2"")"))
        ' C1's formula gives 1 + 2 = 3.
        Assert.Equal("3", sheet.Eval("excel_OUT(""book.xlsx"",""Sheet1"",""C1"")"))
    End Sub

    <Fact>
    Public Sub Excel_IO_reads_outputs_recalculated_from_its_inputs()
        ' A1 is set to 10, and the workbook recalculates before C1 is read: 10 + 2 = 12.
        Assert.Equal("12", New Worksheet().Eval("excel_IO(""book.xlsx"",""Sheet1"",""A1"",10,""C1"")"))
    End Sub

    <Fact>
    Public Sub Excel_QUIT_closes_and_quits()
        Dim sheet As New Worksheet()
        sheet.Eval("excel_IN(""no"",""book.xlsx"",""Sheet1"",""A1"",7)")
        ' After this call the unsaved A1 = 7 is gone (A1 reads 1 again), and the same Excel
        ' instance is still running.
        Assert.Equal("1", sheet.Eval("excel_QUIT(""yes"",""no"",""book.xlsx"")"))
        Dim running = Globals.Excel
        Assert.Equal("1", sheet.Eval("excel_OUT(""book.xlsx"",""Sheet1"",""A1"")"))
        Assert.Same(running, Globals.Excel)
        ' With "Yes" in the second place, the running instance ends, so its reference fails.
        Assert.Equal("1", sheet.Eval("excel_QUIT(""no"",""Yes"",""book.xlsx"")"))
        Assert.ThrowsAny(Of Exception)(Function() running.Workbooks)
    End Sub

    <Fact>
    Public Sub Excel_VISIBLE_needs_a_running_Excel_and_yes_or_no()
        Dim sheet As New Worksheet()
        ' Clearing the global reproduces the state before any workbook is opened.
        Globals.Excel = Nothing
        Assert.Equal("Error: Excel process was not started or connected to yet",
                     Assert.Throws(Of Exception)(Function() sheet.Eval("excel_VISIBLE(""no"")")).Message)
        sheet.Eval("excel_OUT(""book.xlsx"",""Sheet1"",""A1"")")
        Assert.Equal("Error: use yes/no as an input",
                     Assert.Throws(Of Exception)(Function() sheet.Eval("excel_VISIBLE(""maybe"")")).Message)
        ' "No" shows that yes/no is matched case-insensitively, while "maybe" was rejected.
        Assert.Equal("1", sheet.Eval("excel_VISIBLE(""No"")"))
        Assert.False(Globals.Excel.Visible)
        Assert.Equal("1", sheet.Eval("excel_VISIBLE(""yes"")"))
        Assert.True(Globals.Excel.Visible)
    End Sub

    <Fact>
    Public Sub ReadCell_reads_one_cell_by_sheet_name_or_number()
        Dim sheet As New Worksheet()
        ' Row 1, column 2 is B1 = 2.
        Assert.Equal("2", sheet.Eval("readCell(""book.xlsx"",""Sheet1"",1,2)"))
        ' The sheet can be given as a number, where 1 is Sheet1; row 2, column 1 is A2 = 3.
        Assert.Equal("3", sheet.Eval("readCell(""book.xlsx"",1,2,1)"))
        ' The text "1" also finds Sheet1 here, since no sheet is named "1".
        Assert.Equal("3", sheet.Eval("readCell(""book.xlsx"",""1"",1,3)"))
    End Sub

    <Fact>
    Public Sub WriteCell_writes_a_number_or_a_text()
        Dim sheet As New Worksheet()
        Assert.Equal("1", sheet.Eval("writeCell(7,""book.xlsx"",""Sheet1"",1,1)"))
        Assert.Equal("7", sheet.Eval("readCell(""book.xlsx"",""Sheet1"",1,1)"))
        ' Sheet number 2 is Sheet2. Read back, the text keeps its quotes.
        Assert.Equal("1", sheet.Eval("writeCell(""x"",""book.xlsx"",2,1,1)"))
        Assert.Equal("""x""", sheet.Eval("readCell(""book.xlsx"",""Sheet2"",1,1)"))
        ' Without save:yes, writeCell leaves the file at its original 1.
        Assert.Equal(1.0, sheet.Saved("A1"))
        sheet.Define("excel", """save:yes""")
        sheet.Eval("writeCell(8,""book.xlsx"",""Sheet1"",1,1)")
        Assert.Equal(8.0, sheet.Saved("A1"))
    End Sub

    <Fact>
    Public Sub Cell_functions_log_a_missing_sheet_or_cell_and_give_0()
        Dim sheet As New Worksheet()
        Dim result As String = Nothing
        ' Logged captures standard error. The cell functions log a missing sheet or cell and give
        ' 0 instead of throwing.
        Assert.Equal("No worksheet found by specified name or id." & Environment.NewLine,
                     Worksheet.Logged(Sub() result = sheet.Eval("readCell(""book.xlsx"",""Nope"",1,1)")))
        Assert.Equal("0", result)
        Assert.Equal("No worksheet found by specified name or id." & Environment.NewLine,
                     Worksheet.Logged(Sub() result = sheet.Eval("writeCell(1,""book.xlsx"",3,1,1)")))
        Assert.Equal("0", result)
        Assert.Equal("No cell found by specified position." & Environment.NewLine,
                     Worksheet.Logged(Sub() result = sheet.Eval("readCell(""book.xlsx"",""Sheet1"",0,1)")))
        Assert.Equal("0", result)
        Assert.Equal("No cell found by specified position." & Environment.NewLine,
                     Worksheet.Logged(Sub() result = sheet.Eval("writeCell(1,""book.xlsx"",""Sheet1"",1,0)")))
        Assert.Equal("0", result)
        ' A value that cannot be written is logged and gives 0.
        Assert.NotEmpty(Worksheet.Logged(Sub() result = sheet.Eval("writeCell(mat(1,2,1,2),""book.xlsx"",""Sheet1"",1,1)")))
        Assert.Equal("0", result)
    End Sub

    <Fact>
    Public Sub Keep_suppresses_the_quit_setting()
        Dim sheet As New Worksheet()
        sheet.Eval("excel_OUT(""book.xlsx"",""Sheet1"",""A1"")")
        Dim running = Globals.Excel
        sheet.Define("excel", """quit:yes""")
        ' A keep argument, in any case, stops quit:yes from ending Excel after the call.
        sheet.Eval("readCell(""book.xlsx"",""Sheet1"",1,1,keep)")
        sheet.Eval("writeCell(5,""book.xlsx"",""Sheet1"",1,1,Keep)")
        Assert.Same(running, Globals.Excel)
        Assert.NotNull(running.Workbooks)
        ' Without keep, this read obeys quit:yes, so the running instance then fails.
        Assert.Equal("5", sheet.Eval("readCell(""book.xlsx"",""Sheet1"",1,1)"))
        Assert.ThrowsAny(Of Exception)(Function() running.Workbooks)
    End Sub

    <Fact>
    Public Sub A_missing_workbook_is_an_error()
        Dim sheet As New Worksheet()
        Dim missing = Path.Combine(sheet.Folder, "none.xlsx")
        For Each expression In {"excel(""[none.xlsx]Sheet1!A1"")", "excel(""close:none.xlsx"")", "excel_IN(""no"",""none.xlsx"",""Sheet1"",""A1"",1)",
                                "excel_OUT(""none.xlsx"",""Sheet1"",""A1"")", "excel_IO(""none.xlsx"",""Sheet1"",""A1"",1,""A1"")",
                                "excel_QUIT(""no"",""no"",""none.xlsx"")", "excel_EMF(""none.xlsx"",""Sheet1"",""A1"",0)",
                                "excel_PNG(""none.xlsx"",""Sheet1"",""A1"",""a.png"",0)", "excel_PNGv2(""none.xlsx"",""Sheet1"",""A1"",""a.png"")",
                                "excel_PNGv0(""none.xlsx"",""Sheet1"",""A1"",""a.png"")"}
            ' Every one of these reports the missing file with its full path.
            Assert.Equal("File doesn't exist: " & missing, Assert.Throws(Of Exception)(Function() sheet.Eval(expression)).Message)
        Next
        ' readCell and writeCell give a shorter message, without the path.
        Assert.Equal("File doesn't exist.", Assert.Throws(Of Exception)(Function() sheet.Eval("readCell(""none.xlsx"",1,1,1)")).Message)
        Assert.Equal("File doesn't exist.", Assert.Throws(Of Exception)(Function() sheet.Eval("writeCell(1,""none.xlsx"",1,1,1)")).Message)
    End Sub

End Class
