' Implements the SMath function readCell(file, sheet, row, col[, keep]), which returns one cell's
' value from an existing Excel workbook. TryEvaluateExpression resolves the path, picks a sheet by
' number or name, reads the cell and returns it as a number or a quoted string. Failures after the
' file check are logged and leave the result 0. Afterwards Excel is quit when the excel setting
' contains quit:yes, unless keep was given.
Imports System.Collections.Generic
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric

<Computable("readCell", {4, 5})>
Public Class readCell
    Implements IComputable
    Private ReadOnly _description As Dictionary(Of String, String) =
                         New Dictionary(Of String, String) From {
                         {"ENG", "imports data from the Excel cell."},
                         {"RUS", "импортирует данные из файла Excel."},
                         {"UKR", "импортирует данные из файла Excel."},
                         {"BEL", "импортирует данные из файла Excel."}}

    ''' <summary>
    ''' Error texts per language, read by index: 0 missing file, 1 workbook not opened, 2 sheet not
    ''' found, 3 bad row or column.
    ''' </summary>
    Private ReadOnly _messages As Dictionary(Of String, String()) = _
                         New Dictionary(Of String, String())
    Public Sub New ()
        _messages.Add("ENG", { _
                      "File doesn't exist.",
                      "No data found to read.",
                      "No worksheet found by specified name or id.",
                      "No cell found by specified position."})
        _messages.Add("RUS", { _
                      "Указанный файл не существует.",
                      "Не найдено данных для чтения.",
                      "Не найдено листа по указанному имени или идентификатору.",
                      "Не найдено ячейки по указанным координатам."})
    End Sub
    Public Function GetTermInfo(ByVal term As Term, ByVal lang As String) As TermInfo Implements IComputable.GetTermInfo
        Dim localizedDescription As String _
            = If(_description.ContainsKey(lang), _description(lang), _description("ENG"))
        ' The file must be a string; sheet, row and column accept any value and are converted
        ' during evaluation.
        Dim argsSpec = New List(Of ArgumentSections) From {
            ArgumentSections.String,
            ArgumentSections.Any,
            ArgumentSections.Any,
            ArgumentSections.Any
        }
        ' Only a five-argument call gets the extra keep slot and its hint in the description.
        If term.ArgsCount = 5 Then
            localizedDescription = "(file,sheet,row,col,keep) " + localizedDescription
            argsSpec.Add(ArgumentSections.Any)
        Else
            localizedDescription = "(file,sheet,row,col) " + localizedDescription
        End If
        Return New TermInfo(term.Text, term.Type, localizedDescription,
                            CType(64, FunctionSections),
                            True,
                            argsSpec.ConvertAll(Of ArgumentInfo)(Function(x) New ArgumentInfo(x, True)).ToArray())
    End Function
    Public Function TryEvaluateExpression(ByVal value As Entry, ByVal context As Store, ByRef result As Entry) As Boolean  _
        Implements IComputable.TryEvaluateExpression
        ' Stays 0 whenever the Try block below fails before assigning a value.
        result = New Entry(0)
        Dim sFileName as String = Environment.ExpandEnvironmentVariables(context.ToString(value.Items(0)))
        ' Filename with rel. paths support
        If (Not Path.IsPathRooted(sFileName)) AndAlso (Not String.IsNullOrEmpty(context.FileName)) Then
            ' For example, data.xlsx used from a saved sheet calc\a.sm becomes calc\data.xlsx; on
            ' an unsaved sheet the relative path is left to the current directory.
            sFileName = Path.Combine(Path.GetDirectoryName(context.FileName), sFileName)
        End If
        Dim lang = context.SessionProfile.CurrentLanguage.Abbr
        ' Messages exist for ENG and RUS only; any other language falls back to ENG.
        If Not _messages.ContainsKey(lang) Then lang = "ENG"
        ' This check is outside the Try, so a missing file surfaces as an SMath error instead of a
        ' log entry, and the quit step does not run.
        If Not File.Exists(sFileName) Then
            Throw New Exception(_messages(lang)(0))
        End If
        Try
            Dim wbCells As Workbook = Utils.OpenWorkbook(sFileName)
            If wbCells Is Nothing Then
                Throw New Exception(_messages(lang)(1))
            End If
            ' Found worksheet ?
            Dim wsCells As Worksheet = Nothing
            Dim sheetSmath As TDouble = context.ToTNumber(value.Items(1)).obj
            If sheetSmath.isText Then
                ' Quote characters at either end are trimmed before the SMath text is decoded.
                Dim sSheetTitle As String = sheetSmath.Text.Trim(New Char() {ControlChars.Quote})
                sSheetTitle = TermsConverter.DecodeText(sSheetTitle)
                Dim iSheetNo As Integer
                ' Numeric text from 1 to the sheet count selects by position, so "2" picks the
                ' second sheet even if another sheet is named 2; any other text must match a sheet
                ' name exactly, case included.
                If Int32.TryParse(sSheetTitle, iSheetNo) AndAlso iSheetNo > 0 And iSheetNo <= wbCells.Worksheets.Count Then
                    wsCells = wbCells.Worksheets(iSheetNo)
                Else
                    For Each sheet In wbCells.Worksheets
                        If sheet.Name.Equals(sSheetTitle) Then
                            wsCells = sheet
                            Exit For
                        End If
                    Next
                End If
            Else
                ' The Double is rounded to the nearest Integer with ties to even, so 1.6 selects
                ' sheet 2; out-of-range numbers leave no sheet.
                Dim iSheetNo As Integer = sheetSmath.ToDouble()
                If iSheetNo > 0 And iSheetNo <= wbCells.Worksheets.Count Then
                    wsCells = wbCells.Worksheets(iSheetNo)
                End If
            End If
            If wsCells Is Nothing Then
                Throw New Exception(_messages(lang)(2))
            End If
            ' Read cell's value
            Dim iRow As Integer = context.ToTNumber(value.Items(2)).obj.ToDouble()
            Dim iCol As Integer = context.ToTNumber(value.Items(3)).obj.ToDouble()
            ' Row and column are 1-based like Excel's Cells; the same rounding applies, so 0.4
            ' becomes 0 and is rejected.
            If iRow < 1 Or iCol < 1 Then
                Throw New Exception(_messages(lang)(3))
            End If
            Dim xlCell As Microsoft.Office.Interop.Excel.Range = wsCells.Cells(iRow, iCol)
            ' Only Double and Integer cell values become numbers; their text is rewritten from the
            ' standard decimal and argument separators to the session's, so a standard 2.5 becomes
            ' 2,5 when the session uses a comma.
            If VariantType.Double.Equals(VarType(xlCell.Value)) Or _
                    VariantType.Integer.Equals(VarType(xlCell.Value)) Then
                result = New Entry(Converter.CorrectExpressionString(xlCell.Value.ToString(), _
                                    GlobalProfile.DecimalSymbolStandard, _
                                    context.SessionProfile.DecimalSymbol, _
                                    GlobalProfile.ArgumentsSeparatorStandard, _
                                    context.SessionProfile.ArgumentsSeparator))
            Else
                ' Any other type, such as Boolean or Date, is returned as quoted text; an empty
                ' cell has no value, so ToString throws and the result stays 0.
                result = New Entry($"""{xlCell.Value.ToString()}""")
            End If
        Catch ex As Exception
            ' Failures inside the Try are only logged; the function still reports success with the
            ' current result.
            Plugin.LogError(ex.Message)
        Finally
            ' The argument's own term text is compared, not its evaluated value, ignoring case.
            Dim iskeep As Boolean = (value.Items.Length = 5 AndAlso value.Items(4).Text.ToUpper().Equals("KEEP"))
            Dim wsArgs As Entry = New Entry("excel")
            ' Runs after both success and logged failures; quitting needs the excel setting to
            ' contain quit:yes, and nothing happens while Globals.Excel is Nothing.
            If (Not iskeep) AndAlso (context.IsDefined(wsArgs, False) AndAlso (context.ToString(wsArgs).Contains("quit:yes"))) Then
                Globals.Excel?.Quit()
            End If
        End Try
        Return True
    End Function
    Public Function NumericEvaluation(ByVal value As Term, ByVal args As TNumber(), ByRef result As TNumber) As Boolean _
        Implements IComputable.NumericEvaluation
        Return True
    End Function
End Class
