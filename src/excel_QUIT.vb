Imports SMath.Manager
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Registered as excel_QUIT with three text arguments: close flag, quit flag and workbook file.
''' </summary>
<Computable("excel_QUIT", 3)> _
Public Class excel_quit
    Implements IComputable

#Region "Fields"

    ''' <summary>
    ''' Descriptions are keyed by language code, and every entry holds the same argument hint.
    ''' </summary>
    Private ReadOnly _description As New Dictionary(Of String, String) From {
            {"ENG", "(close:(yes|no),quit:(yes|no),file"},
            {"RUS", "(close:(yes|no),quit:(yes|no),file"},
            {"UKR", "(close:(yes|no),quit:(yes|no),file"},
            {"BEL", "(close:(yes|no),quit:(yes|no),file"}}

#End Region

#Region "Methods"

    Public Function GetTermInfo(term As Term, lang As String) As TermInfo Implements IComputable.GetTermInfo

        ' An unknown language code falls back to the ENG entry, so a missing key never throws
        ' here.
        Dim description As String = If(_description.ContainsKey(lang), _description(lang), _description("ENG"))
        ' There is one Text section for each argument, matching the three arguments the attribute
        ' registers.
        Dim sections As New List(Of ArgumentSections)(New ArgumentSections() {ArgumentSections.Text _
                                                                              , ArgumentSections.Text _
                                                                              , ArgumentSections.Text _
                                                                                  })
        ' Each section is wrapped in an ArgumentInfo built with True, and the term's own text and
        ' type pass through unchanged.
        Return New TermInfo(term.Text, term.Type, description, FunctionSections.Real, True, sections.ConvertAll(Of ArgumentInfo)(Function(x) New ArgumentInfo(x, True)).ToArray())

    End Function

    Public Function TryEvaluateExpression(value As Entry, context As SMath.Math.Store, ByRef result As Entry) As Boolean Implements IComputable.TryEvaluateExpression

        ' Case is ignored, so "Yes" counts. Any other text, such as "y" or "true", means no.
        Dim closeWorkbook As Boolean = context.ToString(value.Items(0)).ToLower.Equals("yes")
        Dim quitExcel As Boolean = context.ToString(value.Items(1)).ToLower.Equals("yes")

        ' Forward slashes become backslashes, so "data/book.xlsx" reads as "data\book.xlsx".
        Dim fileName As String = context.ToString(value.Items(2)).Replace("/", "\")

        ' Environment variables in %NAME% form are expanded before the rooted check, so
        ' "%TEMP%\a.xlsx" counts as absolute.
        fileName = System.Environment.ExpandEnvironmentVariables(fileName)

        ' A relative name is resolved against the current document's folder, and the cast requires
        ' context to be a DocumentParams. For example, "book.xlsx" with the document
        ' "C:\calc\sheet.sm" gives "C:\calc\book.xlsx".
        fileName = If(System.IO.Path.IsPathRooted(fileName), fileName, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(CType(context, DocumentParams).FileName), fileName))

        ' The workbook must exist and open even when only quitting is requested.
        If Not System.IO.File.Exists(fileName) Then
            Throw New Exception(String.Format("File doesn't exist: {0}", fileName))
        End If

        Dim wb As Excel.Workbook = OpenWorkbook(fileName)

        ' A workbook of Nothing is reported with the same message as a missing file.
        If IsNothing(wb) Then Throw New Exception(String.Format("File doesn't exist: {0}", fileName))
        ExcelShow()

        ' Close(False) discards unsaved changes to the workbook.
        If closeWorkbook Then Call wb.Close(False)
        ' Quitting comes after closing, so with both flags set the workbook is closed first.
        If quitExcel Then Call Globals.Excel.Quit()

        ' Returns 1 whatever flags were given.
        result = New Entry(1)
        Return True

    End Function

    ''' <summary>
    ''' Reports success without computing any numeric result.
    ''' </summary>
    Public Function NumericEvaluation(value As Term, args() As SMath.Math.Numeric.TNumber, ByRef result As SMath.Math.Numeric.TNumber) As Boolean Implements IComputable.NumericEvaluation
        Return True
    End Function

#End Region

End Class
