Imports System.Collections.Generic
Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric
Imports Microsoft.Office.Interop
Imports System.Threading
Imports System.Drawing

''' <summary>Exports the specified EXCEL range to Clipboard</summary>
<Computable("excel_EMF", 4)>
Public Class excel_emf
	Implements IComputable

	Private ReadOnly _description As New Dictionary(Of String, String) From {
		{"ENG", "(file,sheet,outrange,renderopt:0-1)"},
		{"RUS", "(file,sheet,outrange,renderopt:0-1)"},
		{"UKR", "(file,sheet,outrange,renderopt:0-1)"},
		{"BEL", "(file,sheet,outrange,renderopt:0-1)"}
	}

	Private Sub ThreadProc(sheet As Excel.Worksheet, outRange As String, renderOption As Integer, ByRef output As String)

		Dim fontSize As Integer = 11
		' Options above 3 carry a font size, so several calls can use different label sizes. 4
		' to 302 keep the value as size in mode 2, and values above 303 subtract 300 in mode
		' 3; e.g. 12 gives size 12 in mode 2, and 314 gives size 14 in mode 3.
		If (renderOption > 3) And (renderOption < 303) Then
			'== reexpanded the renderoption to allow the execution  of several terms simultaneously with differrent font sizes
			fontSize = renderOption
			renderOption = 2
		ElseIf renderOption > 303 Then
			fontSize = renderOption - 300
			renderOption = 3
		End If

		Dim rng As Excel.Range = sheet.Range(outRange)
		Dim bContinue As Boolean = False, t As Integer = 0

		While (Not bContinue) AndAlso (t <= 100)
			t += 1
			Try
				sheet.Range(outRange).Select()
				' Modes 1 and 3 copy with printer appearance, and 0 and 2 with screen
				' appearance.
				If (renderOption = 1) Or (renderOption = 3) Then
					sheet.Range(outRange).CopyPicture(Excel.XlPictureAppearance.xlPrinter, Excel.XlCopyPictureFormat.xlPicture)
				Else
					sheet.Range(outRange).CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlPicture)
				End If
				' Set only after CopyPicture returns, so the loop ends on the first copy that
				' does not throw.
				bContinue = True
			Catch ex As Exception
				'repeat on failure
			End Try

			If t = 100 AndAlso Not bContinue Then Throw New ApplicationException("Unable to copy the selected range")
		End While

		' The output is a "|"-separated list whose fields use "#" between name and values.
		' Modes 0 and 1 return only these two fields.
		Dim parms As New List(Of String) From {"clipboard_EMF", String.Format("Option#{0}", renderOption)}
		output = String.Join("|", parms.ToArray)

		If (renderOption = 2) Or (renderOption = 3) Then
			' code to evaluate absolute valued coords in cells{outRange} if the range contained the CELL MARKINGS
			' it is used in the way how we are getting the data from the clipboard in the caller node
			Dim sRangeCellMrk As String = Split(outRange, ":")(0)
			Dim rowOffset As Integer = sheet.Range(sRangeCellMrk).Row
			Dim colOffset As Integer = sheet.Range(sRangeCellMrk).Column

			Dim OutRangeW As Integer = CInt(sheet.Range(outRange).Width)
			Dim OutRangeH As Integer = CInt(sheet.Range(outRange).Height)

			' The target size equals the range size in points, so all coordinates below are in
			' points, measured from the top-left of the labelled background.
			Dim targetW As Integer = OutRangeW
			Dim targetH As Integer = OutRangeH

			Dim colCount As Integer = rng.Columns.Count
			Dim rowCount As Integer = rng.Rows.Count

			' Same margin rule as excel_PNG but in points; e.g. a 144 pt range of 3 columns
			' gives a 36 pt left margin.
			Dim fieldW As Integer = CInt(0.75 * (targetW / colCount))
			Dim fieldH As Integer = CInt(targetH / rowCount)

			' Fixed entries are font size, range size, background size including margins,
			' metafile offset and the centre of the corner label. Column labels and then row
			' labels follow, each as text#x#y.
			parms.AddRange(New String() {
				$"FontSz#{fontSize}",
				$"RangeXY#{OutRangeW}#{OutRangeH}",
				$"bgdXY#{targetW + fieldW}#{targetH + fieldH}",
				$"emfXY#{fieldW}#{fieldH}",
				$"R\C#{fieldW / 2}#{fieldH / 2}"})
			Dim xCOL As Double = fieldW, colIndex As Integer = 0
			For Each pRange As Object In sheet.Range(outrange).Columns
				Dim wCOL = (pRange.Width / OutRangeW) * targetW
				Dim wCOLIndex = colIndex + colOffset
				Dim colName As String = String.Empty
				' Base 26 with no zero digit, as in excel_PNG; e.g. column 28 gives "AB".
				While (wCOLIndex > 0)
					Dim lMod As Integer = (wCOLIndex - 1) Mod 26
					colName = Chr(65 + lMod) & colName
					wCOLIndex = (wCOLIndex - lMod) \ 26
				End While
				parms.Add(String.Format("- {0} -#{1}#{2}", colName, CInt(xCOL + wCOL / 2), fieldH / 2))
				xCOL += wCOL
				colIndex += 1
			Next

			Dim yROW As Double = fieldH, rowIndex As Integer = rowOffset
			For Each pRange As Object In sheet.Range(outrange).Rows
				Dim hROW = (pRange.Height / OutRangeH) * targetH
				parms.Add(String.Format("- {0} -#{1}#{2}", rowIndex, fieldW / 2, CInt(yROW + hROW / 2)))
				yROW += hROW
				rowIndex += 1
			Next

			output = String.Join("|", parms.ToArray)
		End If
	End Sub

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
		Dim renderOption As Integer = context.ToTNumber(value.Items(3)).ToInt32

		fileName = Environment.ExpandEnvironmentVariables(fileName)

		' Relative paths are resolved against the folder of the current worksheet document.
		fileName = If(IO.Path.IsPathRooted(fileName), fileName, IO.Path.Combine(IO.Path.GetDirectoryName(DirectCast(context, DocumentParams).FileName), fileName))
		If Not System.IO.File.Exists(fileName) Then Throw New Exception(String.Format("File doesn't exist: {0}", fileName))

		Dim sheet As Excel.Worksheet = Utils.OpenWorksheet(fileName, sheetName)
		' Returned unchanged if ThreadProc never assigns output.
		Dim strResult As String = "clipboard_NONE"

		' Runs on an STA thread for clipboard access; strResult is captured and written back
		' through the ByRef parameter, and an error is raised again here, on the caller's thread.
		Dim failure As Exception = Nothing
		Dim t As New Thread(Sub()
								Try
									ThreadProc(sheet, outRange, renderOption, strResult)
								Catch ex As Exception
									failure = ex
								End Try
							End Sub)
		t.SetApartmentState(ApartmentState.STA)
		t.Start()
		t.Join()
		If failure IsNot Nothing Then Throw failure

		result = New Entry(String.Format("""{0}""", strResult))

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
