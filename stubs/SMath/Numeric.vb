' Stand-in for SMath Studio's plug-in interface (namespace SMath.Math.Numeric): the values
' that evaluating an entry gives.
Imports System.Globalization

Namespace SMath.Math.Numeric

    Public Class TNumber
        Public ReadOnly obj As NumberBase

        Public Sub New(obj As NumberBase)
            Me.obj = obj
        End Sub

        Public Function ToInt32() As Integer
            Return CInt(obj.ToDouble())
        End Function
    End Class

    ''' <summary>What every value is; ToString gives its worksheet expression.</summary>
    Public MustInherit Class NumberBase
        Public MustOverride Function ToDouble() As Double
    End Class

    ''' <summary>A real number, or a text when isText (Text keeps its quotes).</summary>
    Public Class TDouble
        Inherits NumberBase

        Private ReadOnly _value As Double
        Public ReadOnly Property isText As Boolean
        Public ReadOnly Property Text As String

        Public Sub New(value As Double)
            _value = value
            Text = value.ToString("R", CultureInfo.InvariantCulture)
        End Sub

        Public Sub New(text As String)
            isText = True
            Me.Text = text
        End Sub

        Public Overrides Function ToDouble() As Double
            If isText Then Throw New InvalidCastException(Text & " is not a number")
            Return _value
        End Function

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class TFraction
        Inherits NumberBase

        Public numerator As Double
        Public denominator As Double

        Public Overrides Function ToDouble() As Double
            Return numerator / denominator
        End Function
    End Class

    ''' <summary>A matrix: its elements, rows by columns.</summary>
    Public Class TMatrix
        Inherits NumberBase

        Public ReadOnly Elements As TNumber(,)

        Public Sub New(elements As TNumber(,))
            Me.Elements = elements
        End Sub

        Public Overrides Function ToDouble() As Double
            Throw New InvalidCastException("A matrix is not a number")
        End Function

        Public Overrides Function ToString() As String
            Return "mat(" & String.Join(",", Elements.Cast(Of TNumber)().Select(Function(x) x.obj.ToString())) &
                   "," & Elements.GetLength(0) & "," & Elements.GetLength(1) & ")"
        End Function
    End Class

End Namespace
