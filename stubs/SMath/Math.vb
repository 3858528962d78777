' Stand-in for SMath Studio's plug-in interface (namespace SMath.Math): the worksheet, its
' session settings and the evaluation of entries.
Imports System.Globalization
Imports SMath.Manager
Imports SMath.Math.Numeric

Namespace SMath.Math

    ''' <summary>The worksheet: its file and the names it defines.</summary>
    Public Class Store
        Inherits DocumentParams

        Private ReadOnly _definitions As New Dictionary(Of String, Entry)

        Public ReadOnly Property SessionProfile As New SessionProfile

        Public Sub Define(name As String, value As Entry)
            _definitions(name) = value
        End Sub

        ''' <summary>Whether the worksheet defines the entry's name. The stand-in holds one level of definitions, so the flag changes nothing.</summary>
        Public Function IsDefined(value As Entry, Optional inherited As Boolean = True) As Boolean
            Return value.Items.Length = 0 AndAlso _definitions.ContainsKey(value.Text)
        End Function

        Friend Function Definition(name As String) As Entry
            Return _definitions(name)
        End Function
    End Class

    Public Class SessionProfile
        Public Property CurrentLanguage As New Language
        Public Property DecimalSymbol As Char = "."c
        Public Property ArgumentsSeparator As Char = ","c
    End Class

    Public Class Language
        Public Property Abbr As String = "ENG"
    End Class

    Public NotInheritable Class GlobalProfile
        Public Shared ReadOnly DecimalSymbolStandard As Char = "."c
        Public Shared ReadOnly ArgumentsSeparatorStandard As Char = ","c
    End Class

    Public NotInheritable Class Computation
        ''' <summary>
        ''' The value of a number, a text, a name that the worksheet defines or mat(elements, rows,
        ''' columns).
        ''' </summary>
        Public Shared Function NumericCalculation(value As Entry, context As Store) As TNumber
            Dim first As Char = value.Text(0)
            If first = """"c Then Return New TNumber(New TDouble(value.Text))
            If Char.IsDigit(first) OrElse first = "-"c OrElse first = "."c Then
                Return New TNumber(New TDouble(Double.Parse(value.Text, CultureInfo.InvariantCulture)))
            End If
            If context.IsDefined(value) Then Return NumericCalculation(context.Definition(value.Text), context)
            If value.Text = "mat" AndAlso value.Items.Length > 2 Then
                Dim count As Integer = value.Items.Length - 2
                Dim rows As Integer = NumericCalculation(value.Items(count), context).ToInt32()
                Dim columns As Integer = NumericCalculation(value.Items(count + 1), context).ToInt32()
                If rows < 1 OrElse rows * columns <> count Then Throw New Exception("mat needs rows x columns elements")
                Dim elements(rows - 1, columns - 1) As TNumber
                For i As Integer = 0 To count - 1
                    elements(i \ columns, i Mod columns) = NumericCalculation(value.Items(i), context)
                Next
                Return New TNumber(New TMatrix(elements))
            End If
            Throw New Exception(value.Text & " is not defined")
        End Function

        ''' <summary>The entry of the value: a number, a quoted text or mat(...).</summary>
        Public Shared Function Preprocessing(value As Entry, context As Store) As Entry
            Return New Entry(NumericCalculation(value, context).obj.ToString())
        End Function
    End Class

End Namespace
