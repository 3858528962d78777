Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports Microsoft.Office.Interop

Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric

Imports System.Threading

''' <summary>Exports the specified EXCEL range in PNG-file</summary>
<Computable("excel_PNG", 5) > Public Class excel_png
	Implements IComputable

	Private ReadOnly _description As New Dictionary(Of String, String) From {
		{"ENG", "(file,sheet,outrange,pngpath,renderopt:0-3)"},
		{"RUS", "(file,sheet,outrange,pngpath,renderopt:0-3)"},
		{"UKR", "(file,sheet,outrange,pngpath,renderopt:0-3)"},
		{"BEL", "(file,sheet,outrange,pngpath,renderopt:0-3)"}
	}

	''' <summary>
	''' Shared by all excel_png calls, so only the last hashed call is remembered. Alternating
	''' between two ranges redraws every time.
	''' </summary>
	Private Shared _hashOld As String = String.Empty

	Private Sub ThreadProc(sheet As Excel.Worksheet, fontSize As Integer, outRange As String, outPath As String, renderOption As Integer, ByRef errorCounter As Integer)
		Dim bContinue As Boolean = False
		Dim i As Integer = 0
		Dim rng As Excel.Range = sheet.Range(outRange)
		Dim colCount As Integer = rng.Columns.Count
		Dim rowCount As Integer = rng.Rows.Count

		' errorCounter counts the failed attempts: a copy that throws, or no metafile on the
		' clipboard after it. Each is tried again, so no older clipboard picture is saved.
		While (Not bContinue) AndAlso (errorCounter <= 100)
			Try
				sheet.Range(outRange).Select()
				sheet.Range(outRange).CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlPicture)
			Catch ex As Exception
				errorCounter += 1
				' The 100th failed copy throws instead of looping on.
				If errorCounter = 100 Then Throw New ApplicationException("Unable to copy the selected range")
				Continue While
			End Try

			Dim EMF As Imaging.Metafile = Nothing

			If Clipboard.Open(IntPtr.Zero) Then
				If Clipboard.IsFormatAvailable(14) <> 0 Then
					Dim hptr As IntPtr = Clipboard.GetData(14)
					' Format 14 is the Windows enhanced metafile format. Passing True lets the
					' Metafile delete the handle when disposed, which the Using on EMF does.
					EMF = New Imaging.Metafile(hptr, True)
				End If
				Clipboard.Close()
			End If

			If EMF Is Nothing Then
				errorCounter += 1
				Continue While
			End If

			'== Insert the image in the clipboard into a new Bitmap
			Dim EMFsize As Size = EMF.Size
			Dim PNG_Scale As Integer = 3
			Dim PNG_ScaleImg As Integer = PNG_Scale
			' Modes 1 and 3 draw the metafile at 8x and reduce it to 3x with bicubic
			' filtering; e.g. a 200x100 metafile is drawn at 1600x800 and saved at 600x300.
			' Modes 0 and 2 draw once at 3x.
			If (renderOption = 1) Or (renderOption = 3) Then PNG_ScaleImg = 8
			Dim iW As Integer = EMFsize.Width * PNG_ScaleImg
			Dim iH As Integer = EMFsize.Height * PNG_ScaleImg
			Dim OW As Integer = EMFsize.Width * PNG_Scale
			Dim OH As Integer = EMFsize.Height * PNG_Scale

			Using EMF
				Using BMP = New Bitmap(OW, OH)
					Using BMPImg = New Bitmap(iW, iH)
						Using g0 = Graphics.FromImage(BMPImg)
							g0.Clear(Color.White)
							g0.DrawImage(EMF, 0, 0, iW, iH)
						End Using
						Using g = Graphics.FromImage(BMP)
							If (renderOption = 1) Or (renderOption = 3) Then
								g.SmoothingMode = SmoothingMode.HighQuality
								g.InterpolationMode = InterpolationMode.HighQualityBicubic
								g.DrawImage(BMPImg, 0, 0, OW, OH)
							Else
								g.DrawImageUnscaled(BMPImg, 0, 0, OW, OH)
							End If

							'== save covers range
							If (renderOption = 0) Or (renderOption = 1) Then
								BMP.Save(outPath, ImageFormat.Png)
							ElseIf (renderOption = 2) Or (renderOption = 3) Then
								' evaluate the correcting coords in cells{outRange} if the range contained the CELL MARKINGS
								Dim sRangeCellMrk = Split(outRange, ":")(0)
								Dim rowOffset As Integer = sheet.Range(sRangeCellMrk).Row
								Dim colOffset As Integer = sheet.Range(sRangeCellMrk).Column

								Dim OutRangeW As Integer = CInt(sheet.Range(outRange).Width)
								Dim OutRangeH As Integer = CInt(sheet.Range(outRange).Height)

								Dim rangeW As Integer = BMP.Width
								Dim rangeH As Integer = BMP.Height

								' Label margins: the left one is three quarters of the average
								' column width and the top one is one average row height, in
								' output pixels. E.g. 900 px over 3 columns gives 225, and 300
								' px over 10 rows gives 30.
								Dim fieldW As Integer = CInt(0.75 * (rangeW / colCount))
								Dim fieldH As Integer = CInt(rangeH / rowCount)

								Dim markImg As Image = New Bitmap(rangeW + fieldW, rangeH + fieldH)
								Using g1 = Graphics.FromImage(markImg), labelFont As New Font("Times New Roman", fontSize * PNG_Scale)
									g1.Clear(Color.White)
									g1.DrawImage(BMP, New Point(fieldW, fieldH))

									Dim sf As New StringFormat() With {.LineAlignment = StringAlignment.Center, .Alignment = StringAlignment.Center}

									' Font sizes are multiplied by PNG_Scale so labels keep
									' their size relative to the 3x image.
									g1.DrawString("R\C", labelFont, Brushes.Black, New PointF(fieldW / 2, fieldH / 2), sf)

									Dim xCOL As Double = fieldW
									i = 0
									Dim wCOL As Double = 0
									Dim wCOLIndex As Integer = 0

									For Each pRange As Object In sheet.Range(outRange).Columns

										wCOL = pRange.Width  'in Pt
										' Column widths come in points and are scaled by the
										' pixel-per-point ratio of the whole range; e.g. a 48
										' pt column of a 144 pt range drawn 900 px wide takes
										' 300 px.
										wCOL = (wCOL / OutRangeW) * rangeW

										wCOLIndex = i + colOffset
										Dim colName As String = String.Empty
										Dim lMod As Integer = 0
										' Converts the 1-based column number to letters in
										' base 26 with no zero digit. E.g. 28 gives remainder
										' 1 ("B"), then 1 gives "A", so "AB"; 26 gives "Z".
										While (wCOLIndex > 0)
											lMod = (wCOLIndex - 1) Mod 26
											colName = Chr(65 + lMod) & colName
											wCOLIndex = (wCOLIndex - lMod) \ 26
										End While

										g1.DrawString("- " & colName & " -", labelFont, Brushes.Black, New PointF(xCOL + wCOL / 2, fieldH / 2), sf)
										xCOL += wCOL
										i += 1
									Next

									i = 0
									Dim yROW As Double = fieldH
									Dim hROW As Double = 0
									Dim hROWIndex As Integer = rowOffset

									For Each pRange As Object In sheet.Range(outrange).Rows

										hROW = pRange.Height  'in Pt
										hROW = (hROW / OutRangeH) * rangeH

										g1.DrawString("- " & hROWIndex.ToString & " -", labelFont, Brushes.Black, New PointF(fieldW / 2, yROW + hROW / 2), sf)
										yROW += hROW
										hROWIndex += 1
									Next
									markImg.Save(outPath, ImageFormat.Png)
								End Using
								markImg.Dispose()
							Else
								Throw New ApplicationException("Incorrect render option; set to 0 - 3")
							End If
						End Using
					End Using
				End Using
			End Using
			bContinue = True
		End While
	End Sub

	Private Function Evaluate(fileName As String, sheetName As String, outRange As String, outPath As String, renderOption As Integer) As String

		Dim sheet As Excel.Worksheet = Utils.OpenWorksheet(fileName, sheetName)
		Dim rng As Excel.Range = sheet.Range(outRange)
		Dim colCount As Integer = rng.Columns.Count
		Dim rowCount As Integer = rng.Rows.Count
		Dim fontSize As Integer = 11
		' Values above 3 carry the label font size and switch to mode 3; e.g. 14 gives font
		' size 14 in mode 3.
		If (renderOption <> 0) And (renderOption > 3) Then
			fontSize = renderOption
			renderOption = 3
		End If

		' Only modes 1 and 3 are cached; modes 0 and 2 redraw on every call.
		If (renderOption = 1) Or (renderOption = 3) Then
			' proceed the drawing actions only if something was changed compared to the previous cast
			' calculate a hash using conditions to draw
			Dim vals(rowCount, colCount) As Object
			' A single-cell range returns a scalar Value rather than an array, so it is stored
			' at (1,1) to match the 1-based array Excel returns for larger ranges.
			If (colCount * rowCount) > 1 Then
				vals = CType(rng.Value, Object(,))
			Else
				vals(1, 1) = rng.Value
			End If

			Dim data As New List(Of String)(New String() {"excel_img_hash", fileName, sheetName, outRange, outPath, renderOption.ToString, fontSize.ToString, colCount, rowCount})

			' Nothing cells keep their place and numbers are rounded to four decimals, so a
			' change smaller than 0.0001 does not trigger a redraw.
			vals.Cast(Of Object)().ToList().ForEach(Sub(x) data.Add(If(IsNumeric(x), CDbl(x).ToString("F4"), x)))

			' join all into one string and compose a hash
			Dim hash As String = String.Join("*/\*", data.ToArray).GetHashCode.ToString

			' the conditions are the same as in the previous cast
			' let's do nothing thus speeding up processing
			If hash = _hashOld Then Return String.Format("""{0}""", outPath)
			_hashOld = hash
		End If

		Dim errorCounter As Integer = 0
		Dim failure As Exception = Nothing

		' Clipboard access needs a single-threaded apartment, so the copy runs on its own STA
		' thread, and Join keeps the call synchronous. errorCounter is captured by the lambda
		' and passed ByRef, so the failure count is visible here after Join, and an error on
		' that thread is raised again here.
		Dim t As New Thread(Sub()
								Try
									ThreadProc(sheet, fontSize, outRange, outPath, renderOption, errorCounter)
								Catch ex As Exception
									failure = ex
								End Try
							End Sub)
		t.SetApartmentState(ApartmentState.STA)
		t.Start()
		t.Join()

		' A failed export is not remembered, so the next call with the same cells tries again.
		If (failure IsNot Nothing) Or (errorCounter > 100) Then _hashOld = String.Empty
		If failure IsNot Nothing Then Throw failure
		If (errorCounter > 100) Then Throw New ApplicationException("Unable to obtain the image")

		' Quoted so the worksheet receives the path as a string.
		Return String.Format("""{0}""", outPath)
	End Function

	''' <summary>
	'''   Returns information about term (description, arguments info, etc.).
	''' </summary>
	''' <param name="term">Term.</param>
	''' <param name="lang">Description language.</param>
	Public Function GetTermInfo(term As Term, lang As String) As TermInfo Implements IComputable.GetTermInfo
		Dim description As String = If(_description.ContainsKey(lang), _description(lang), _description("ENG"))
		Dim args As New List(Of ArgumentSections) From {
			ArgumentSections.Any,
			ArgumentSections.Any,
			ArgumentSections.Any,
			ArgumentSections.Any,
			ArgumentSections.Number
			}
		Return New TermInfo(term.Text, term.Type, description, FunctionSections.Value And Not FunctionSections.Plot,
									True, args.ConvertAll(Function(x) New ArgumentInfo(x, True)).ToArray)
	End Function

	''' <summary>
	'''   Tries to evaluate the function.
	''' </summary>
	''' <param name="value">Entry that is being evaluated.</param>
	''' <param name="context">Represent math state at the current point of the document.</param>
	''' <param name="result">Where to write the result.</param>
	Public Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean Implements IComputable.TryEvaluateExpression
		'== Compute arguments. It throw exception if some error is occur.
		Dim fileName As String = context.ToString(value.Items(0)).Replace("/", "\")
		Dim sheetName As String = context.ToString(value.Items(1))
		Dim outRange As String = context.ToString(value.Items(2))
		Dim outPath As String = context.ToString(value.Items(3)).Replace("/", "\")
		Dim renderOption As Integer = context.ToTNumber(value.Items(4)).ToInt32

		fileName = Environment.ExpandEnvironmentVariables(fileName)
		outPath = Environment.ExpandEnvironmentVariables(outPath)

		' Relative paths are resolved against the folder of the current worksheet document;
		' context must be a DocumentParams.
		fileName = If(IO.Path.IsPathRooted(fileName), fileName, IO.Path.Combine(IO.Path.GetDirectoryName(DirectCast(context, DocumentParams).FileName), fileName))
		If Not System.IO.File.Exists(fileName) Then Throw New Exception(String.Format("File doesn't exist: {0}", fileName))

		outPath = If(IO.Path.IsPathRooted(outPath), outPath, System.IO.Path.Combine(IO.Path.GetDirectoryName(DirectCast(context, DocumentParams).FileName), outPath))
		Dim strResult As String = Evaluate(fileName, sheetName, outRange, outPath, renderOption)

		result = New Entry(strResult)

		'=====================================================================================
		'= Return True if result was convertible, otherwise - False
		Return True

	End Function

	''' <summary>
	'''   Tries get result of numeric function.
	''' </summary>
	''' <param name="value">Entry that is being evaluated.</param>
	''' <param name="args">Numeric representation of arguments.</param>
	''' <param name="result">Where to write the result.</param>
	Public Function NumericEvaluation(value As Term, args() As TNumber, ByRef result As TNumber) As Boolean Implements IComputable.NumericEvaluation
		'=====================================================================================
		'= Do nothing...
		Return True
	End Function

End Class
