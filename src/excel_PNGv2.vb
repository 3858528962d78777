' Two SMath functions export a rectangular Excel range as a PNG image. Each resolves the file and
' output paths against the document's folder, opens the worksheet, and copies the range as a
' screen bitmap. It then reads that bitmap back from the clipboard on a separate STA thread.
' excel_PNGv2 first hashes the inputs and cell values and skips the export when they match the
' last one written; otherwise it frames the picture with row numbers and column letters before
' saving. excel_PNGv0 saves the clipboard picture unchanged, and both return the output path
' wrapped in quotes.
#Region " Imports "

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports SMath.Manager
Imports Excel = Microsoft.Office.Interop.Excel

#End Region

''' <summary>
''' The 4 matches the four Text argument sections declared in GetTermInfo.
''' </summary>
<Computable("excel_PNGv2", 4)> _
Public Class excel_pngv2
    Implements IComputable

#Region "Fields"

    ''' <summary>
    ''' Argument hint for the function. Every language key maps to the same text, and GetTermInfo
    ''' falls back to ENG for any other key.
    ''' </summary>
    Private ReadOnly _description As New Dictionary(Of String, String) From {
            {"ENG", "(file,sheet,outrange,pngpath)"},
            {"RUS", "(file,sheet,outrange,pngpath)"},
            {"UKR", "(file,sheet,outrange,pngpath)"},
            {"BEL", "(file,sheet,outrange,pngpath)"}}

    ''' <summary>
    ''' Hash of the last written export. It is Shared, so one value serves every excel_pngv2
    ''' instance. Only the most recent export is remembered, so two calls with different inputs that
    ''' alternate re-export every time.
    ''' </summary>
    Private Shared _hashOld As String = String.Empty

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the output path in quotes. Steps: read values and hash them, copy the range as a
    ''' picture, poll the clipboard, draw the labelled bitmap, save it.
    ''' </summary>
    Private Function Evaluate(fileName As String, sheetName As String, outRange As String, outPath As String) As String
        Dim ws As Excel.Worksheet = OpenWorksheet(fileName, sheetName) ' < Open WorkSheet

        Dim sheetRange As Excel.Range = ws.Range(outRange) ' < define input range
        Dim c As Integer = sheetRange.Columns.Count ' < columns
        Dim r As Integer = sheetRange.Rows.Count ' < rows

        Dim rangeValues(r, c) As Object ' < define input array

        ' Range.Value gives a 2-D Object array for several cells but a single value for one cell.
        ' A 1x1 range is therefore stored by hand into element (1,1).
        If c * r > 1 Then
            rangeValues = DirectCast(sheetRange.Value, Object(,))
        Else
            rangeValues(1, 1) = sheetRange.Value
        End If

        ' The tag, file, sheet, range, output path and size all go into the key, so the same
        ' values in another range or sheet, or for another PNG, still force a new export.
        Dim data As New List(Of String)(New String() {"excel_img_hash", fileName, sheetName, outRange, outPath, CStr(c), CStr(r)})

        ' Empty cells keep their place, and numbers are formatted to 4 decimals. For example,
        ' 1.23456 becomes "1.2346", so changes past the fourth decimal do not trigger a
        ' re-export.
        rangeValues.Cast(Of Object)().ToList().ForEach(Sub(x) data.Add(If(IsNumeric(x), CDbl(x).ToString("F4"), x)))

        Dim hash As String = String.Join("*/\*", data.ToArray()).GetHashCode().ToString()

        ' Unchanged inputs return the same quoted path without touching the clipboard or the
        ' existing PNG.
        If hash = _hashOld Then Return String.Format(
         """{0}""",
         outPath)

        ' Attempt limit of the copy loop: the 100th failed copy raises an error. The clipboard
        ' loop below keeps its own count.
        Dim attemptLimit As Integer = 100

        Dim cntr As Integer ' < define retry counter
        Dim imageDone As Boolean = False ' < paste flag

        cntr = 0

        ' Top-left cell of the range, e.g. "B3" from "B3:D7". Its row and column start the labels,
        ' and a range without a colon yields the whole text.
        Dim firstAddress As String = Split(outRange, ":")(0)

        Dim firstRow As Integer = ws.Range(firstAddress).Row
        Dim firstCol As Integer = ws.Range(firstAddress).Column

        ' Selecting or copying can throw while Excel is busy, so each exception is counted and the
        ' copy is retried at once.
        While Not imageDone AndAlso cntr <= 100

            Try

                ws.Range(outRange).Select()

                ws.Range(outRange).CopyPicture(
                    Microsoft.Office.Interop.Excel.XlPictureAppearance.xlScreen,
                    Microsoft.Office.Interop.Excel.XlCopyPictureFormat.xlBitmap)
                imageDone = True

            Catch ex As Exception
                cntr += 1
            End Try

            ' With cntr starting at 0, this fires on the 100th exception, before the loop
            ' condition is checked again.
            If cntr = attemptLimit Then Throw New System.ApplicationException("Unable to copy the selected range")

        End While

        Dim img As Image = Nothing ' < define image

        cntr = 0
        Dim imageReady As Boolean = False

        ' Clipboard access needs a single-threaded apartment, so polling runs on its own STA
        ' thread. img, imageReady and cntr are captured and shared with this method.
        Dim imageThread As New System.Threading.Thread(
        Sub()
            ' A miss sleeps 10 ms, so the poller gives up after roughly one second.
            While Not imageReady AndAlso cntr <= 100
                If Clipboard.ContainsImage() Then
                    img = Clipboard.GetImage()
                    imageReady = True
                Else
                    cntr += 1
                    System.Threading.Thread.Sleep(10)
                End If
            End While
        End Sub)
        imageThread.SetApartmentState(System.Threading.ApartmentState.STA)

        imageThread.Start()

        ' Join returns only when the poller has finished, leaving imageReady set or cntr above
        ' 100, so this loop ends after one pass.
        While (Not imageReady AndAlso cntr <= 100)
            imageThread.Join()
        End While

        ' The poller stops after 101 misses without an image.
        If Not imageReady Then Throw New System.ApplicationException("Unable to obtain the image")

        ' Range size in points, rounded to whole numbers. It scales each column's and row's point
        ' size into image pixels.
        Dim rangeWidthPt As Integer = Convert.ToInt32(ws.Range(outRange).Width)
        Dim rangeHeightPt As Integer = Convert.ToInt32(ws.Range(outRange).Height)

        Dim imgwidthpxls As Integer = img.Width
        Dim imgheightpxls As Integer = img.Height

        ' Label margins: the left one is three quarters of an average column width and the top one
        ' is an average row height. A 400x200 pixel image of 4 columns and 10 rows gives 75 and 20
        ' pixels.
        Dim offs4lines As Integer = Convert.ToInt32(0.75 * (imgwidthpxls / c))
        Dim offs4rows As Integer = Convert.ToInt32(imgheightpxls / r)

        ' Canvas is the picture plus both margins. The picture is drawn at the margin offset,
        ' leaving the top-left corner for the R\C label.
        Dim bm As Bitmap = New Bitmap(imgwidthpxls + offs4lines, imgheightpxls + offs4rows)

        Using g As Drawing.Graphics = System.Drawing.Graphics.FromImage(bm), labelFont As New Font("Times New Roman", 11, FontStyle.Bold)

            g.Clear(Color.White)

            g.DrawImage(img, New Point(offs4lines, offs4rows))

            Dim sf As New StringFormat
            sf.LineAlignment = StringAlignment.Center
            sf.Alignment = StringAlignment.Center

            ' Centred in the corner cell, since sf centres text on both axes around the given
            ' point.
            g.DrawString("R\C", labelFont, Brushes.Black, New PointF(offs4lines / 2, offs4rows / 2), sf)

            Dim x As Double = offs4lines
            Dim colcntr As Integer = 0

            Dim NewWidth As Double
            Dim OldWidth As Double = 0
            Dim Counter As Integer = 0

            ' Each column's pixel width is its share of the range width in points times the image
            ' width, so labels centre on the real column even when widths differ. For example, a
            ' 50 pt column of a 200 pt range in a 400 px image is 100 px, and its label sits 50 px
            ' past x.
            For Each cc As Object In ws.Range(outRange).Columns
                OldWidth = cc.Width()
                NewWidth = OldWidth / rangeWidthPt * imgwidthpxls
                Counter = colcntr + firstCol

                Dim ColName As String = String.Empty
                Dim Remainder As Integer = 0

                ' Converts the 1-based column number to letters in bijective base 26. For 28,
                ' remainder 1 gives "B", then (28-1)\26 = 1 gives "A", so the result is "AB".
                While Counter > 0

                    Remainder = (Counter - 1) Mod 26
                    ColName = Chr(65 + Remainder) & ColName
                    Counter = (Counter - Remainder) \ 26

                End While

                g.DrawString("- " & ColName & " -", labelFont, Brushes.Black, New PointF(x + NewWidth / 2, offs4rows / 2), sf)
                x += NewWidth
                colcntr += 1
            Next

            ' Row labels start below the top margin and count up from the range's first sheet row.
            Dim y As Double = offs4rows

            Dim NewHeigth As Double
            Dim OldHeigth As Double = 0
            Dim rowcntr As Integer = firstRow

            ' Row heights are scaled like column widths. A 15 pt row of a 150 pt range in a 200 px
            ' image is 20 px high, with its label 10 px below y.
            For Each rr As Object In ws.Range(outRange).Rows
                OldHeigth = rr.Height()
                NewHeigth = OldHeigth / rangeHeightPt * imgheightpxls
                g.DrawString("- " & rowcntr.ToString() & " -", labelFont, Brushes.Black, New PointF(offs4lines / 2, y + NewHeigth / 2), sf)
                y += NewHeigth
                rowcntr += 1
            Next
        End Using

        bm.Save(outPath, ImageFormat.Png)
        ' Remembered only once the PNG is written, so a failed export is tried again.
        _hashOld = hash
        bm.Dispose()
        img.Dispose()

        Return String.Format("""{0}""", outPath)

    End Function

    ''' <summary>
    ''' Describes the function to SMath: four Text arguments, with the hint in the requested
    ''' language or ENG.
    ''' </summary>
    Public Function GetTermInfo(term As Term, lang As String) As TermInfo Implements IComputable.GetTermInfo

        Dim description As String = If(_description.ContainsKey(lang), _description(lang), _description("ENG"))
        Dim sections As New List(Of ArgumentSections)(New ArgumentSections() {ArgumentSections.Text _
                                                                              , ArgumentSections.Text _
                                                                              , ArgumentSections.Text _
                                                                              , ArgumentSections.Text})
        Return New TermInfo(term.Text, term.Type, description, FunctionSections.Real, True, sections.ConvertAll(Of ArgumentInfo)(Function(x) New ArgumentInfo(x, True)).ToArray())
    End Function

    ''' <summary>
    ''' Reads the four arguments as text, turns slashes into backslashes, expands %VAR% environment
    ''' variables, and joins relative paths to the folder of the current document.
    ''' </summary>
    Public Function TryEvaluateExpression(value As Entry, context As SMath.Math.Store, ByRef result As Entry) As Boolean Implements IComputable.TryEvaluateExpression

        Dim filename As String = context.ToString(value.Items(0)).Replace("/", "\")
        Dim sheetName As String = context.ToString(value.Items(1))
        Dim range As String = context.ToString(value.Items(2))
        Dim outpath As String = context.ToString(value.Items(3)).Replace("/", "\")

        filename = Environment.ExpandEnvironmentVariables(filename)
        outpath = Environment.ExpandEnvironmentVariables(outpath)

        ' The CType cast requires the context to be a DocumentParams, whose FileName gives the
        ' base folder.
        filename = If(System.IO.Path.IsPathRooted(filename), filename, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(CType(context, DocumentParams).FileName), filename))

        ' Only the input workbook is checked for existence, before the output path is resolved.
        If Not System.IO.File.Exists(filename) Then
            Throw New Exception(String.Format("File doesn't exist: {0}", filename))
        End If

        outpath = If(System.IO.Path.IsPathRooted(outpath), outpath, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(CType(context, DocumentParams).FileName), outpath))

        Dim v As String = Evaluate(filename, sheetName, range, outpath)

        result = New Entry(v)
        Return True
    End Function

    ''' <summary>
    ''' Returns True without assigning result.
    ''' </summary>
    Public Function NumericEvaluation(value As Term, args() As SMath.Math.Numeric.TNumber, ByRef result As SMath.Math.Numeric.TNumber) As Boolean Implements IComputable.NumericEvaluation

        Return True

    End Function

#End Region

End Class

''' <summary>
''' Same arguments and path handling as excel_PNGv2, but with no hash check and no labels, so every
''' call copies and saves again.
''' </summary>
<Computable("excel_PNGv0", 4)> _
Public Class excel_pngv0
    Implements IComputable

#Region "Fields"

    Private ReadOnly _description As New Dictionary(Of String, String) From {
            {"ENG", "(file,sheet,outrange,pngpath)"},
            {"RUS", "(file,sheet,outrange,pngpath)"},
            {"UKR", "(file,sheet,outrange,pngpath)"},
            {"BEL", "(file,sheet,outrange,pngpath)"}}

#End Region

#Region "Methods"

    ''' <summary>
    ''' Polls the clipboard every 10 ms, sleeping after a hit as well as after a miss. The ByRef
    ''' flags let the caller read the image and the miss count once the thread ends.
    ''' </summary>
    Private Sub ThreadProc(ByRef imageDone As Boolean, ByRef capturedImage As Drawing.Image, ByRef errorCounter As Integer)

        While Not imageDone AndAlso errorCounter <= 100

            If Clipboard.ContainsImage() Then
                capturedImage = Clipboard.GetImage()
                imageDone = True

            Else
                errorCounter += 1

            End If

            System.Threading.Thread.Sleep(10)

        End While

    End Sub

    Private Function Evaluate(fileName As String, sheetName As String, outRange As String, outPath As String) As String

        Dim ws As Excel.Worksheet = OpenWorksheet(fileName, sheetName)

        Dim imageDone As Boolean = False
        Dim errorCounter As Integer = 0

        Dim sheetRange As Excel.Range = ws.Range(outRange)

        While Not imageDone AndAlso errorCounter <= 100
            Try
                sheetRange.Select()

                sheetRange.CopyPicture(
                    Microsoft.Office.Interop.Excel.XlPictureAppearance.xlScreen,
                    Microsoft.Office.Interop.Excel.XlCopyPictureFormat.xlBitmap)
                imageDone = True

            Catch ex As Exception
                errorCounter += 1

            End Try
            ' The 100th exception ends the copy attempts with an error.
            If errorCounter = 100 Then Throw New System.ApplicationException("Unable to copy the selected range")
        End While

        Dim imageReady As Boolean = False
        Dim capturedImage As Drawing.Image = Nothing
        errorCounter = 0

        ' The lambda hands the method's own locals to ThreadProc ByRef on a separate STA thread,
        ' which clipboard access needs.
        Dim ImageThread As System.Threading.Thread = New System.Threading.Thread(Sub() ThreadProc(imageReady, capturedImage, errorCounter))
        ImageThread.SetApartmentState(System.Threading.ApartmentState.STA)

        ImageThread.Start()

        ' A single Join suffices because ThreadProc returns only after an image arrives or 101
        ' polls miss.
        ImageThread.Join()

        If Not imageReady Then Throw New System.ApplicationException("Unable to obtain the image")

        ' The clipboard bitmap is written as PNG without margins or labels.
        capturedImage.Save(outPath, ImageFormat.Png)
        capturedImage.Dispose()
        capturedImage = Nothing

        Return String.Format("""{0}""", outPath)

    End Function

    Public Function GetTermInfo(term As Term, lang As String) As TermInfo Implements IComputable.GetTermInfo

        Dim description As String = If(_description.ContainsKey(lang), _description(lang), _description("ENG"))
        Dim sections As New List(Of ArgumentSections)(New ArgumentSections() {ArgumentSections.Text _
                                                                              , ArgumentSections.Text _
                                                                              , ArgumentSections.Text _
                                                                              , ArgumentSections.Text})
        Return New TermInfo(term.Text, term.Type, description, FunctionSections.Real, True, sections.ConvertAll(Of ArgumentInfo)(Function(x) New ArgumentInfo(x, True)).ToArray())
    End Function

    Public Function TryEvaluateExpression(value As Entry, context As SMath.Math.Store, ByRef result As Entry) As Boolean Implements IComputable.TryEvaluateExpression

        Dim filename As String = context.ToString(value.Items(0)).Replace("/", "\")
        Dim sheetName As String = context.ToString(value.Items(1))
        Dim range As String = context.ToString(value.Items(2))
        Dim outpath As String = context.ToString(value.Items(3)).Replace("/", "\")

        filename = Environment.ExpandEnvironmentVariables(filename)
        outpath = Environment.ExpandEnvironmentVariables(outpath)

        filename = If(System.IO.Path.IsPathRooted(filename), filename, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(CType(context, DocumentParams).FileName), filename))

        If Not System.IO.File.Exists(filename) Then
            Throw New Exception(String.Format("File doesn't exist: {0}", filename))
        End If

        outpath = If(System.IO.Path.IsPathRooted(outpath), outpath, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(CType(context, DocumentParams).FileName), outpath))

        Dim v As String = Evaluate(filename, sheetName, range, outpath)

        result = New Entry(v)
        Return True
    End Function

    Public Function NumericEvaluation(value As Term, args() As SMath.Math.Numeric.TNumber, ByRef result As SMath.Math.Numeric.TNumber) As Boolean Implements IComputable.NumericEvaluation

        Return True

    End Function

#End Region

End Class
