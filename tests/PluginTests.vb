Imports SMath.Manager

''' <summary>Jobs 0 to 3 and the rules of the worksheet's names.</summary>
Public Class PluginTests

    <Fact>
    Public Sub The_host_lists_the_sixteen_terms_with_descriptions()
        ' Host.Main writes its listing to the console, so the test captures Console.Out and puts
        ' it back in Finally, so a throwing Main cannot leave later tests writing into this
        ' StringWriter.
        Dim original = Console.Out
        Dim output As New StringWriter()
        Console.SetOut(output)
        Try
            Host.Main({Path.Combine(Path.GetTempPath(), "doc.sm")})
        Finally
            Console.SetOut(original)
        End Try
        ' RemoveEmptyEntries drops blank lines, so only real listing lines are compared.
        Dim lines = output.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        ' Each line starts with the name and the argument count, so the first two comma fields
        ' identify a term. Overloads count apart: excel with 0, 1 and 2 arguments is three of the
        ' sixteen. Ordinal sorting makes the check independent of the order the host prints in.
        Assert.Equal({"excel, 0", "excel, 1", "excel, 2", "excel_EMF, 4", "excel_IN, 5", "excel_IO, 5", "excel_OUT, 3",
                      "excel_PNG, 5", "excel_PNGv0, 4", "excel_PNGv2, 4", "excel_QUIT, 3", "excel_VISIBLE, 1",
                      "readCell, 4", "readCell, 5", "writeCell, 5", "writeCell, 6"},
                     lines.Select(Function(line) String.Join(",", line.Split(","c).Take(2))).OrderBy(Function(s) s, StringComparer.Ordinal))
        ' Contains matches whole lines, so these three pin the exact description text after the
        ' count.
        Assert.Contains("excel, 0, {save:(yes|no),quit:(yes|no)} controls the behavior of functions", lines)
        Assert.Contains("readCell, 5, (file,sheet,row,col,keep) imports data from the Excel cell.", lines)
        Assert.Contains("excel, 2, (value,link) read/write cells", lines)
    End Sub

    <Fact>
    Public Sub Excel_operand_gives_the_default_settings()
        ' With no excel variable defined, the bare operand gives both settings off. The result is
        ' a text, so it keeps its quotes.
        Assert.Equal("""save:no,quit:no""", New Worksheet().Eval("excel"))
    End Sub

    <Fact>
    Public Sub Excel_gives_its_commands_and_help()
        Dim sheet As New Worksheet()
        Assert.Equal("""?|help|show|hide|quit|close""", sheet.Eval("excel(""cmd"")"))
        Dim help = """excel(cmd|link)" & Environment.NewLine & "excel(value,link)"""
        ' "help" and "?" must give the same two-line text, with the usage forms joined by
        ' Environment.NewLine.
        Assert.Equal(help, sheet.Eval("excel(""help"")"))
        Assert.Equal(help, sheet.Eval("excel(""?"")"))
    End Sub

    <Fact>
    Public Sub Link_placeholders_take_the_worksheet_values()
        Dim sheet As New Worksheet()
        sheet.Define("n", "2")
        ' {n} becomes 2, so the link names B2, which the fixture sets to 4.
        Assert.Equal("4", sheet.Eval("excel(""[book.xlsx]Sheet1!B{n}"")"))
        ' A text value that holds a placeholder is expanded in turn.
        sheet.Define("cell", """A{ n }""")
        ' cell expands to A{ n }, and that placeholder expands again. The spaces inside the braces
        ' are tolerated, giving A2 = 3.
        Assert.Equal("3", sheet.Eval("excel(""[book.xlsx]Sheet1!{cell}"")"))
    End Sub

    <Fact>
    Public Sub Arguments_are_evaluated_in_the_worksheet()
        Dim sheet As New Worksheet()
        sheet.Define("file", """book.xlsx""")
        sheet.Define("row", "2")
        ' readCell takes the row first, then the column: row 2, column 1 is A2 = 3.
        Assert.Equal("3", sheet.Eval("readCell(file,""Sheet1"",row,1)"))
        Dim ex = Assert.Throws(Of Exception)(Function() sheet.Eval("excel_OUT(nofile,""Sheet1"",""A1"")"))
        ' An undefined argument name is an error with this exact message, not a text.
        Assert.Equal("nofile is not defined", ex.Message)
    End Sub

    <Fact>
    Public Sub Leaves_what_it_does_not_handle_to_the_host()
        Dim sheet As New Worksheet()
        ' No function takes four arguments under this name, and a link without "!" is no cell.
        Assert.False(sheet.Evaluates("excel_OUT(""book.xlsx"",""Sheet1"",""A1"",1)", Nothing))
        ' Evaluates returns False for these, so the host can try other handlers. The result
        ' argument is passed as Nothing because it is not read.
        Assert.False(sheet.Evaluates("excel(""[book.xlsx]Sheet1"")", Nothing))
    End Sub

End Class
