Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric

''' <summary>
''' A worksheet function that Plugin registers and hands its entries to.
''' </summary>
Public Interface IComputable
    Function GetTermInfo(term As Term, lang As String) As TermInfo
    Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean
    Function NumericEvaluation(value As Term, args As TNumber(), ByRef result As TNumber) As Boolean
End Interface
