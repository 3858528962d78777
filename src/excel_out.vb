' Provides excel_OUT, which reads a range from a worksheet and returns its contents as a worksheet
' value. It takes the file, the sheet and the range, and resolves the file the same way as
' excel_IN and excel_IO.
Imports System.IO
Imports SMath.Math
Imports SMath.Math.Numeric

Imports SMath.Manager

<Computable("excel_OUT", New Integer() {3})> Public Class excel_out : Implements IComputable

  Private ReadOnly _description As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
    {"ENG", "(file,sheet,value)"},
    {"RUS", "(file,sheet,value)"},
    {"UKR", "(file,sheet,value)"},
    {"BEL", "(file,sheet,value)"}
  }

  Public Function GetTermInfo(term As Term, lang As String) As TermInfo Implements IComputable.GetTermInfo
    Dim description As String = If(_description.ContainsKey(lang), _description(lang), _description("ENG"))
    ' The three argument sections match the three arguments registered in the attribute.
    Dim sects As List(Of ArgumentSections) = New List(Of ArgumentSections) From {
      ArgumentSections.Argument,
      ArgumentSections.Argument,
      ArgumentSections.Argument
    }
    Return New TermInfo(term.Text, term.Type, description, FunctionSections.Function, True, sects.ConvertAll(Function(x) New ArgumentInfo(x, True)).ToArray())
  End Function

  Public Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean Implements IComputable.TryEvaluateExpression
    Dim filePath = value.Items(0).ToString(context).Replace("/", "\")
    Dim sheet = value.Items(1).ToString(context)
    Dim range = value.Items(2).ToString(context)
    '{File Checking} Begin
    ' macros checking
    filePath = Environment.ExpandEnvironmentVariables(filePath)

    ' Relative paths resolve against the folder of the current document once environment variables
    ' are expanded. After the existence check, the range contents are turned into an entry and
    ' preprocessed in the document's context.
    filePath = If(Path.IsPathRooted(filePath), filePath, Path.Combine(Path.GetDirectoryName(DirectCast(context, DocumentParams).FileName), filePath))

    If Not File.Exists(filePath) Then
      Throw New Exception(String.Format("File doesn't exist: {0}", filePath))
    End If
    '{File Checking} End

    Dim inputDataEntry = Utils.OpenWorksheet(filePath, sheet).Range(range).ToEntry
    '#CHANGE 2.1.697
    result = Computation.Preprocessing(inputDataEntry, context)
    '#ENDCHANGE

    Return True
  End Function

  ''' <summary>
  ''' Reports success without computing anything; the range is read only in TryEvaluateExpression.
  ''' </summary>
  Public Function NumericEvaluation(value As Term, args As TNumber(), ByRef result As TNumber) As Boolean Implements IComputable.NumericEvaluation
    Return True
  End Function

End Class
