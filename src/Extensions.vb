Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric

''' <summary>
''' Evaluates the functions' arguments in the worksheet, and small helpers that they share.
''' </summary>
Public Module Extensions

    <Extension>
    Public Function ToTNumber(context As Store, value As Entry) As TNumber
        Return Computation.NumericCalculation(value, context)
    End Function

    <Extension>
    Public Function ToTNumber(value As Entry, context As Store) As TNumber
        Return Computation.NumericCalculation(value, context)
    End Function

    ''' <summary>A text without its quotes, or a number with the standard decimal symbol.</summary>
    <Extension>
    Public Function ToString(context As Store, value As Entry) As String
        Dim number As NumberBase = context.ToTNumber(value).obj
        If TypeOf number Is TDouble AndAlso DirectCast(number, TDouble).isText Then
            Dim text As String = TermsConverter.DecodeText(DirectCast(number, TDouble).Text)
            Return text.Substring(1, text.Length - 2)
        End If
        Return number.ToDouble().ToString(New NumberFormatInfo With {.NumberDecimalSeparator = GlobalProfile.DecimalSymbolStandard})
    End Function

    <Extension>
    Public Function ToString(value As Entry, context As Store) As String
        Return context.ToString(value)
    End Function

End Module
