' SMath function that shows or hides the connected Excel window. It takes yes or no in any letter
' case, stores the choice in Globals.Visible, calls ExcelShow and returns 1.
Imports SMath.Manager

<Computable("excel_VISIBLE", 1)> _
Public Class excel_visible
    Implements IComputable

#Region "Fields"

    Private ReadOnly _description As New Dictionary(Of String, String) From {
            {"ENG", "(visible:(yes|no))"},
            {"RUS", "(visible:(yes|no))"},
            {"UKR", "(visible:(yes|no))"},
            {"BEL", "(visible:(yes|no))"}}

#End Region

#Region "Methods"

    Public Function GetTermInfo(term As Term, lang As String) As TermInfo Implements IComputable.GetTermInfo

        Dim description As String = If(_description.ContainsKey(lang), _description(lang), _description("ENG"))
        Dim sections As New List(Of ArgumentSections)(New ArgumentSections() {ArgumentSections.Boolean})
        Return New TermInfo(term.Text, term.Type, description, FunctionSections.Real, True, sections.ConvertAll(Of ArgumentInfo)(Function(x) New ArgumentInfo(x, True)).ToArray())

    End Function

    Public Function TryEvaluateExpression(value As Entry, context As SMath.Math.Store, ByRef result As Entry) As Boolean Implements IComputable.TryEvaluateExpression
        Dim visibleText As String = context.ToString(value.Items(0)).ToLower()

        ' Text is lowercased first, so "YES" is accepted but "1" or "true" raises this error.
        If visibleText <> "yes" And visibleText <> "no" Then Throw New Exception("Error: use yes/no as an input")
        ' Needs an Excel instance already held in Globals.Excel; this function never starts one.
        If Globals.Excel Is Nothing Then Throw New Exception("Error: Excel process was not started or connected to yet")

        Globals.Visible = visibleText = "yes"
        ExcelShow()
        result = New Entry(1)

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
