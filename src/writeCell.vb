' Implements the SMath function writeCell(value, file, sheet, row, column[, keep]), which stores
' one value into a cell of an existing workbook. TryEvaluateExpression locates the file and sheet
' as readCell does, writes the value as text or a number, and saves only when the excel setting
' contains save:yes. It returns 1 on success or 0 after a logged failure. The Finally block then
' quits Excel under the same quit:yes and keep rules.
Imports System.Collections.Generic
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric

<Computable("writeCell", {5, 6})>
Public Class writeCell
    Implements IComputable

    Private ReadOnly _description As Dictionary(Of String, String) =
                         New Dictionary(Of String, String) From {
                         {"ENG", "exports data to the Excel cell."},
                         {"RUS", "экспортирует данные в файл Excel."},
                         {"UKR", "экспортирует данные в файл Excel."},
                         {"BEL", "экспортирует данные в файл Excel."}}

    ''' <summary>
    ''' Same table as readCell; index 1 is reported when the workbook cannot be opened, even though
    ''' this function writes.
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
    Public Function GetTermInfo(ByVal term As Term, ByVal lang As String) As TermInfo _
        Implements IComputable.GetTermInfo
        Dim localizedDescription As String _
            = If(_description.ContainsKey(lang), _description(lang), _description("ENG"))
        ' Unlike readCell, the file slot accepts any value; context.ToString turns it into text.
        Dim argsSpec = New List(Of ArgumentSections) From {
            ArgumentSections.Any,
            ArgumentSections.Any,
            ArgumentSections.Any,
            ArgumentSections.Any,
            ArgumentSections.Any
        }
        If term.ArgsCount = 6 Then
            localizedDescription = "(value,file,sheet,row,column,keep) " + localizedDescription
            argsSpec.Add(ArgumentSections.Any)
        Else
            localizedDescription = "(value,file,sheet,row,column) " + localizedDescription
        End If
        Return New TermInfo(term.Text, term.Type, localizedDescription, _
                            CType(64, FunctionSections), _
                            True, _
                            argsSpec.ConvertAll(Of ArgumentInfo)(Function(x) New ArgumentInfo(x, True)).ToArray())
    End Function
    Public Function TryEvaluateExpression(ByVal value As Entry, ByVal context As Store, ByRef result As Entry) As Boolean  _
        Implements IComputable.TryEvaluateExpression
        ' 0 signals failure; only a completed write, followed by a save when one is requested,
        ' sets it to 1.
        result = New Entry(0)
        Dim sFileName as String = Environment.ExpandEnvironmentVariables(context.ToString(value.Items(1)))
        Dim lang = context.SessionProfile.CurrentLanguage.Abbr
        ' Messages exist for ENG and RUS only; any other language falls back to ENG.
        If Not _messages.ContainsKey(lang) Then lang = "ENG"
        ' Filename with rel. paths support
        If (Not Path.IsPathRooted(sFileName)) AndAlso (Not String.IsNullOrEmpty(context.FileName)) Then
            ' Relative names resolve against the worksheet's own folder, as in readCell.
            sFileName = Path.Combine(Path.GetDirectoryName(context.FileName), sFileName)
        End If
        ' A missing file is raised outside the Try, so writeCell never creates a workbook and the
        ' quit step does not run.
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
            Dim sheetSmath As TDouble = context.ToTNumber(value.Items(2)).obj
            If sheetSmath.isText Then
                Dim sSheetTitle As String = sheetSmath.Text.Trim(New Char() {ControlChars.Quote})
                sSheetTitle = TermsConverter.DecodeText(sSheetTitle)
                Dim iSheetNo As Integer
                ' Numeric text from 1 to the sheet count is a position; other text must match a
                ' sheet name exactly.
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
                ' Rounded to the nearest Integer with ties to even, so 2.5 selects sheet 2.
                Dim iSheetNo As Integer = sheetSmath.ToDouble()
                If iSheetNo > 0 And iSheetNo <= wbCells.Worksheets.Count Then
                    wsCells = wbCells.Worksheets(iSheetNo)
                End If
            End If
            If wsCells Is Nothing Then
                Throw New Exception(_messages(lang)(2))
            End If
            Dim iRow As Integer = context.ToTNumber(value.Items(3)).obj.ToDouble()
            Dim iCol As Integer = context.ToTNumber(value.Items(4)).obj.ToDouble()
            ' Row and column are 1-based; values that round to 0 or below are rejected.
            If iRow < 1 Or iCol < 1 Then
                Throw New Exception(_messages(lang)(3))
            End If
            Dim xlCell As Range = wsCells.Cells(iRow, iCol)
            ' A failed write is logged, and the save and the result of 1 below are skipped.
            Try
                Dim sCell = value.Items(0)
                ' Only a term whose own text is quoted, such as "abc", is written as text; any
                ' other term, including a variable name, is evaluated and written as a Double, so
                ' 2*3 writes 6.
                Dim isString As Boolean = ((sCell.Text.StartsWith("""") AndAlso sCell.Text.EndsWith("""")))
                xlCell.Value() = If(isString, _
                                    context.ToString(sCell), _
                                    context.ToTNumber(sCell).obj.ToDouble())
            Catch ex As Exception
                Plugin.LogError(ex.Message)
                ' Returning here still runs the Finally block, so the quit rule applies even after
                ' a failed write.
                Return True
            End Try
            Dim wsArgs As Entry = New Entry("excel")
            If context.IsDefined(wsArgs, False) AndAlso (context.ToString(wsArgs).Contains("save:yes")) Then
                ' The workbook is obtained again through Utils.OpenWorkbook and saved; a Nothing
                ' return skips the save without a message.
                Utils.OpenWorkbook(sFileName)?.Save()
            End If
            result = New Entry(1)
        Catch ex As Exception
            Plugin.LogError(ex.Message)
        Finally
            ' Here keep is the sixth argument, compared by its term text regardless of case.
            Dim iskeep As Boolean = (value.Items.Length = 6 AndAlso value.Items(5).Text.ToUpper().Equals("KEEP"))
            Dim wsArgs As Entry = New Entry("excel")
            ' Quits only when the excel setting contains quit:yes; without it the Excel instance
            ' stays open between calls.
            If (Not iskeep) AndAlso (context.IsDefined(wsArgs, False) AndAlso (context.ToString(wsArgs).Contains("quit:yes"))) Then
                Globals.Excel?.Quit()
            End If
        End Try
        ' Always True; success or failure is carried by the result value and the log.
        Return True
    End Function
    Public Function NumericEvaluation(ByVal value As Term, ByVal args As TNumber(), ByRef result As TNumber) As Boolean _
        Implements IComputable.NumericEvaluation
        Return True
    End Function
End Class
