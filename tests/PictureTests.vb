Imports System.Drawing

''' <summary>Jobs 15 to 18: a range's picture on the clipboard and in PNG files.</summary>
Public Class PictureTests

    ''' <summary>A1:B2 is two default columns of 48 pt by two rows of 15 pt: 96 x 30 pt, 128 x 40 px.</summary>
    Private Shared Function Size(file As String) As Size
        Using picture As New Bitmap(file)
            Return picture.Size
        End Using
    End Function

    <Fact>
    Public Sub Excel_EMF_copies_the_metafile_and_describes_its_layout()
        Dim sheet As New Worksheet()
        Assert.Equal("""clipboard_EMF|Option#1""", sheet.Eval("excel_EMF(""book.xlsx"",""Sheet1"",""A1:B2"",1)"))
        Assert.NotEqual(0, Clipboard.IsFormatAvailable(14))
        Assert.Equal("""clipboard_EMF|Option#2|FontSz#11|RangeXY#96#30|bgdXY#132#45|emfXY#36#15|R\C#18#7.5|- A -#60#7.5|- B -#108#7.5|- 1 -#18#22|- 2 -#18#38""",
                     sheet.Eval("excel_EMF(""book.xlsx"",""Sheet1"",""A1:B2"",2)"))
        Assert.StartsWith("""clipboard_EMF|Option#2|FontSz#14|", sheet.Eval("excel_EMF(""book.xlsx"",""Sheet1"",""A1:B2"",14)"))
        Assert.StartsWith("""clipboard_EMF|Option#3|FontSz#12|", sheet.Eval("excel_EMF(""book.xlsx"",""Sheet1"",""B2"",312)"))
        ' An error on the copying thread comes back to the caller instead of ending the program.
        Assert.ThrowsAny(Of Exception)(Function() sheet.Eval("excel_EMF(""book.xlsx"",""Sheet1"",""A0"",0)"))
    End Sub

    <Fact>
    Public Sub Excel_PNG_draws_the_metafile_three_times_over_with_or_without_labels()
        Dim sheet As New Worksheet()
        Dim plain = Path.Combine(sheet.Folder, "plain.png")
        Assert.Equal("""" & plain & """", sheet.Eval("excel_PNG(""book.xlsx"",""Sheet1"",""A1:B2"",""plain.png"",0)"))
        Assert.Equal(New Size(3 * 128, 3 * 40), Size(plain))
        ' Mode 1 draws at eight times and reduces to three.
        sheet.Eval("excel_PNG(""book.xlsx"",""Sheet1"",""A1:B2"",""smooth.png"",1)")
        Assert.Equal(New Size(3 * 128, 3 * 40), Size(Path.Combine(sheet.Folder, "smooth.png")))
        ' The labels add three quarters of a mean column on the left and a mean row on top.
        sheet.Eval("excel_PNG(""book.xlsx"",""Sheet1"",""A1:B2"",""labels.png"",2)")
        Assert.Equal(New Size(3 * 128 + 144, 3 * 40 + 60), Size(Path.Combine(sheet.Folder, "labels.png")))
        Assert.Equal("Incorrect render option; set to 0 - 3",
                     Assert.Throws(Of ApplicationException)(Function() sheet.Eval("excel_PNG(""book.xlsx"",""Sheet1"",""A1:B2"",""bad.png"",-1)")).Message)
    End Sub

    <Fact>
    Public Sub Excel_PNG_skips_unchanged_cells_in_modes_1_and_3()
        Dim sheet As New Worksheet()
        sheet.SetWidth(4, 0)
        Dim file = Path.Combine(sheet.Folder, "fine.png")
        sheet.Eval("excel_PNG(""book.xlsx"",""Sheet1"",""A1:B2"",""fine.png"",3)")
        Assert.Equal(New Size(3 * 128 + 144, 3 * 40 + 60), Size(file))
        IO.File.Delete(file)
        sheet.Eval("excel_PNG(""book.xlsx"",""Sheet1"",""A1:B2"",""fine.png"",3)")
        Assert.False(IO.File.Exists(file))
        sheet.Eval("excel_IN(""no"",""book.xlsx"",""Sheet1"",""A1"",5)")
        sheet.Eval("excel_PNG(""book.xlsx"",""Sheet1"",""A1:B2"",""fine.png"",3)")
        Assert.True(IO.File.Exists(file))
        ' A hidden column D fails to copy, and no older picture is saved in its place; shown
        ' again, the same cells are exported.
        Dim hidden = Path.Combine(sheet.Folder, "hidden.png")
        Assert.Equal("Unable to copy the selected range",
                     Assert.Throws(Of ApplicationException)(Function() sheet.Eval("excel_PNG(""book.xlsx"",""Sheet1"",""D1:D2"",""hidden.png"",3)")).Message)
        Assert.False(IO.File.Exists(hidden))
        sheet.Eval("excel(""close:book.xlsx"")")
        sheet.SetWidth(4, 9)
        sheet.Eval("excel_PNG(""book.xlsx"",""Sheet1"",""D1:D2"",""hidden.png"",3)")
        Assert.True(IO.File.Exists(hidden))
    End Sub

    <Fact>
    Public Sub Excel_PNGv2_exports_with_labels_unless_unchanged()
        Dim sheet As New Worksheet()
        sheet.SetWidth(4, 0)
        Dim file = Path.Combine(sheet.Folder, "v2.png")
        Assert.Equal("""" & file & """", sheet.Eval("excel_PNGv2(""book.xlsx"",""Sheet1"",""A1:B2"",""v2.png"")"))
        Assert.Equal(New Size(128 + 48, 40 + 20), Size(file))
        IO.File.Delete(file)
        sheet.Eval("excel_PNGv2(""book.xlsx"",""Sheet1"",""A1:B2"",""v2.png"")")
        Assert.False(IO.File.Exists(file))
        sheet.Eval("excel_PNGv2(""book.xlsx"",""Sheet1"",""A1:B2"",""other.png"")")
        Assert.True(IO.File.Exists(Path.Combine(sheet.Folder, "other.png")))
        ' A hidden column D fails to copy; shown again, the same cells are exported.
        Dim hidden = Path.Combine(sheet.Folder, "hidden.png")
        Assert.Throws(Of ApplicationException)(Function() sheet.Eval("excel_PNGv2(""book.xlsx"",""Sheet1"",""D1:D2"",""hidden.png"")"))
        sheet.Eval("excel(""close:book.xlsx"")")
        sheet.SetWidth(4, 9)
        sheet.Eval("excel_PNGv2(""book.xlsx"",""Sheet1"",""D1:D2"",""hidden.png"")")
        Assert.True(IO.File.Exists(hidden))
    End Sub

    <Fact>
    Public Sub Excel_PNGv0_exports_the_plain_range()
        Dim sheet As New Worksheet()
        Dim file = Path.Combine(sheet.Folder, "v0.png")
        Assert.Equal("""" & file & """", sheet.Eval("excel_PNGv0(""book.xlsx"",""Sheet1"",""A1:B2"",""v0.png"")"))
        Assert.Equal(New Size(128, 40), Size(file))
    End Sub

End Class
