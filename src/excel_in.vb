' Provides excel_IN, which writes a value or matrix into a worksheet range and can save the
' workbook afterwards. The five arguments are a save flag, the file, the sheet, the top-left
' target cell and the value. The file is checked for existence before the worksheet is opened, and
' 1 is returned once the write is done.
Imports System.IO
Imports SMath.Math
Imports SMath.Math.Numeric

Imports SMath.Manager

<Computable("excel_IN", New Integer() {5})> Public Class excel_in : Implements IComputable

  Private ReadOnly _description As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
    {"ENG", "(save:(yes|no),file,sheet,inpcell,value)"},
    {"RUS", "(save:(yes|no),file,sheet,inpcell,value)"},
    {"UKR", "(save:(yes|no),file,sheet,inpcell,value)"},
    {"BEL", "(save:(yes|no),file,sheet,inpcell,value)"}
  }

  Public Function GetTermInfo(term As Term, lang As String) As TermInfo Implements IComputable.GetTermInfo
    ' Unknown interface languages fall back to the ENG description. The five argument sections
    ' match the count registered in the attribute.
    Dim description As String = If(_description.ContainsKey(lang), _description(lang), _description("ENG"))
    Dim sects As List(Of ArgumentSections) = New List(Of ArgumentSections) From {
      ArgumentSections.Argument,
      ArgumentSections.Argument,
      ArgumentSections.Argument,
      ArgumentSections.Argument,
      ArgumentSections.Argument
    }
    Return New TermInfo(term.Text, term.Type, description, FunctionSections.Function, True, sects.ConvertAll(Function(x) New ArgumentInfo(x, True)).ToArray())
  End Function

  Public Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean Implements IComputable.TryEvaluateExpression
    ' Only "yes", in any letter case, enables saving; any other text leaves the workbook unsaved.
    Dim save = value.Items(0).ToString(context).ToLower.Equals("yes")
    Dim filePath = value.Items(1).ToString(context).Replace("/", "\")
    Dim sheet = value.Items(2).ToString(context)
    Dim inpcell = value.Items(3).ToString(context)
    Dim outcell = value.Items(4).ToTNumber(context)

    '{File Checking} Begin
    ' macros checking
    filePath = Environment.ExpandEnvironmentVariables(filePath)

    ' Environment variables such as %USERPROFILE% are expanded first. A relative path is then
    ' resolved against the folder of the current worksheet document.
    filePath = If(Path.IsPathRooted(filePath), filePath, Path.Combine(Path.GetDirectoryName(DirectCast(context, DocumentParams).FileName), filePath))

    If Not File.Exists(filePath) Then
      Throw New Exception(String.Format("File doesn't exist: {0}", filePath))
    End If
    '{File Checking} End

    Dim ws = Utils.OpenWorksheet(filePath, sheet)

    ' A 2×3 matrix written to B2 fills B2:D3, while a scalar fills only B2.
    Dim output = If(TypeOf outcell.obj Is TMatrix, DirectCast(outcell.obj, TMatrix).ToCell, outcell.ToCell)
    ws.Range(inpcell).Resize(output.GetLength(0), output.GetLength(1)).Formula = output

    Dim wb = Utils.OpenWorkbook(filePath)

    If save AndAlso wb IsNot Nothing Then
      wb.Save()
    End If

    result = New Entry(1)
    Return True
  End Function

  Public Function NumericEvaluation(value As Term, args As TNumber(), ByRef result As TNumber) As Boolean Implements IComputable.NumericEvaluation
    Return True
  End Function

End Class
