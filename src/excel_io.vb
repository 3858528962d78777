' Provides excel_IO, which writes a value into one range of a worksheet and then reads another
' range of the same sheet. This lets results of the workbook's own formulas come back into the
' calculation. The five arguments are the file, the sheet, the input cell, the value and the
' output range. Nothing here saves the workbook.
Imports System.IO
Imports SMath.Math
Imports SMath.Math.Numeric

Imports SMath.Manager

<Computable("excel_IO", New Integer() {5})> Public Class excel_io : Implements IComputable

  Private ReadOnly _description As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
    {"ENG", "(file,sheet,inpcell,value,outrange)"},
    {"RUS", "(file,sheet,inpcell,value,outrange)"},
    {"UKR", "(file,sheet,inpcell,value,outrange)"},
    {"BEL", "(file,sheet,inpcell,value,outrange)"}
  }

  Public Function GetTermInfo(term As Term, lang As String) As TermInfo Implements IComputable.GetTermInfo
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
    ' Forward slashes are turned into backslashes so that mixed separators form a Windows path
    ' before expansion and resolution.
    Dim filePath = value.Items(0).ToString(context).Replace("/", "\")
    Dim sheet = value.Items(1).ToString(context)
    Dim inpcell = value.Items(2).ToString(context)
    Dim inpvalu = value.Items(3).ToTNumber(context)
    Dim outrang = value.Items(4).ToString(context)
    '{File Checking} Begin
    ' macros checking
    filePath = Environment.ExpandEnvironmentVariables(filePath)

    ' A relative path is taken from the folder of the current document, which requires the context
    ' to be a DocumentParams. A missing file stops evaluation with an exception naming the full
    ' path.
    filePath = If(Path.IsPathRooted(filePath), filePath, Path.Combine(Path.GetDirectoryName(DirectCast(context, DocumentParams).FileName), filePath))

    If Not File.Exists(filePath) Then
      Throw New Exception(String.Format("File doesn't exist: {0}", filePath))
    End If
    '{File Checking} End

    Dim ws = Utils.OpenWorksheet(filePath, sheet)

    ' The write has to come before the read, since outrang may hold formulas that depend on
    ' inpcell. The written block takes the shape of the value, starting at the top-left cell of
    ' inpcell.
    Dim output = If(TypeOf inpvalu.obj Is TMatrix, DirectCast(inpvalu.obj, TMatrix).ToCell, inpvalu.ToCell)
    ws.Range(inpcell).Resize(output.GetLength(0), output.GetLength(1)).Formula = output

    ' The output range is converted to an entry and preprocessed in the document's context, and
    ' the result is returned.
    Dim inputDataEntry = ws.Range(outrang).ToEntry

    '#CHANGE 2.1.697
    result = Computation.Preprocessing(inputDataEntry, context)
    '#ENDCHANGE

    Return True

  End Function

  Public Function NumericEvaluation(value As Term, args As TNumber(), ByRef result As TNumber) As Boolean Implements IComputable.NumericEvaluation

    Return True
  End Function

End Class
