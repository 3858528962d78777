' Defines the zero-argument SMath function excel, whose value is the text "save:no,quit:no".
' readCell and writeCell check whether excel is defined in the worksheet context and search its
' text for save:yes and quit:yes. A value containing those flags turns on saving after a write and
' quitting Excel after each call.
Imports XLSXupdate.Functions
Imports System.Collections.Generic
Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric

Namespace Global.XLSXupdate.Operands
    ''' <summary>
    ''' The {0} array lists the accepted argument counts, here none.
    ''' </summary>
    <Computable("excel", {0})>
    Public Class excel
        Implements IComputable

        Private ReadOnly _description As Dictionary(Of String, String) =
                             New Dictionary(Of String, String) From {
                             {"ENG", "{save:(yes|no),quit:(yes|no)} controls the behavior of functions"},
                             {"RUS", "{save:(yes|no),quit:(yes|no)} управляет поведением функций"},
                             {"UKR", "{save:(yes|no),quit:(yes|no)} управляет поведением функций"},
                             {"BEL", "{save:(yes|no),quit:(yes|no)} управляет поведением функций"}}

        Public Function GetTermInfo(ByVal term As Term, ByVal lang As String) As TermInfo Implements IComputable.GetTermInfo
            Dim localizedDescription As String = If(_description.ContainsKey(lang), _description(lang), _description("ENG"))
            Return New TermInfo(term.Text, term.Type, localizedDescription, FunctionSections.None, True, New ArgumentInfo() {})
        End Function
        Public Function TryEvaluateExpression(ByVal value As Entry, ByVal context As Store, ByRef result As Entry) As Boolean  _
            Implements IComputable.TryEvaluateExpression
            ' The doubled quotes put quote marks around the text, so the result is a string value;
            ' this default contains neither flag.
            result = New Entry("""save:no,quit:no""")
            Return True
        End Function
        Public Function NumericEvaluation(ByVal value As Term, ByVal args As TNumber(), ByRef result As TNumber) As Boolean _
            Implements IComputable.NumericEvaluation
            Return True
        End Function
    End Class
End Namespace
