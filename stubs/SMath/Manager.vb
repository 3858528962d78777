' Stand-in for SMath Studio's plug-in interface (namespace SMath.Manager): the worksheet
' expressions, terms and plug-in contract that the plug-in and the example host use.
Imports System.Text.RegularExpressions
Imports SMath.Math

Namespace SMath.Manager

    ''' <summary>
    ''' A worksheet expression: a number, a "text" (quotes kept), a name, or a call name(arg, ...).
    ''' </summary>
    Public Class Entry
        Private Shared ReadOnly Token As New Regex("\G(?:-?(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?|[\p{L}_][\p{L}\p{Nd}_]*)")

        Public ReadOnly Property Text As String
        Public ReadOnly Property Items As Entry()

        Public Sub New(expression As String)
            Dim position As Integer = 0
            Dim parsed As Entry = Parse(expression, position)
            SkipSpaces(expression, position)
            If position < expression.Length Then Throw New FormatException("Unexpected text in expression: " & expression)
            Text = parsed.Text
            Items = parsed.Items
        End Sub

        Private Sub New(text As String, items As Entry())
            Me.Text = text
            Me.Items = items
        End Sub

        Private Shared Function Parse(expression As String, ByRef position As Integer) As Entry
            SkipSpaces(expression, position)
            If position >= expression.Length Then Throw New FormatException("Missing expression: " & expression)
            Dim start As Integer = position
            If expression(position) = """"c Then
                Dim closing As Integer = expression.IndexOf(""""c, position + 1)
                If closing < 0 Then Throw New FormatException("Unclosed text: " & expression)
                position = closing + 1
                Return New Entry(expression.Substring(start, position - start), New Entry() {})
            End If
            Dim token As Match = Entry.Token.Match(expression, position)
            If Not token.Success Then Throw New FormatException("Unexpected text in expression: " & expression)
            position += token.Length
            Dim items As New List(Of Entry)
            SkipSpaces(expression, position)
            If Not Char.IsDigit(token.Value(0)) AndAlso token.Value(0) <> "-"c AndAlso token.Value(0) <> "."c _
                    AndAlso position < expression.Length AndAlso expression(position) = "("c Then
                Do
                    position += 1
                    items.Add(Parse(expression, position))
                    SkipSpaces(expression, position)
                    If position >= expression.Length Then Throw New FormatException("Unclosed call: " & expression)
                Loop While expression(position) = ","c
                If expression(position) <> ")"c Then Throw New FormatException("Unexpected text in expression: " & expression)
                position += 1
            End If
            Return New Entry(token.Value, items.ToArray())
        End Function

        Private Shared Sub SkipSpaces(expression As String, ByRef position As Integer)
            While position < expression.Length AndAlso Char.IsWhiteSpace(expression(position))
                position += 1
            End While
        End Sub

        Public Overrides Function ToString() As String
            If Items.Length = 0 Then Return Text
            Return Text & "(" & String.Join(",", Items.Select(Function(item) item.ToString())) & ")"
        End Function
    End Class

    Public Enum TermType
        Operand
        [Function]
    End Enum

    Public Class Term
        Public ReadOnly Property Text As String
        Public ReadOnly Property Type As TermType
        Public ReadOnly Property ArgsCount As Integer

        Public Sub New(text As String, type As TermType, argsCount As Integer)
            Me.Text = text
            Me.Type = type
            Me.ArgsCount = argsCount
        End Sub
    End Class

    ''' <summary>What a plug-in tells the host about a term it handles.</summary>
    Public Class TermInfo
        Public ReadOnly Property Text As String
        Public ReadOnly Property Description As String
        Public ReadOnly Property Arguments As ArgumentInfo()

        ''' <summary>The section and the Boolean flag order the term in the program's menus, which the stand-in has none of.</summary>
        Public Sub New(text As String, type As TermType, description As String, section As FunctionSections, visible As Boolean, arguments As ArgumentInfo())
            Me.Text = text
            Me.Description = description
            Me.Arguments = arguments
        End Sub
    End Class

    ''' <summary>One argument of a term; the stand-in only counts them.</summary>
    Public Class ArgumentInfo
        Public Sub New(section As ArgumentSections, visible As Boolean)
        End Sub
    End Class

    Public Enum ArgumentSections
        Argument
        [String]
        Any
        Text
        [Boolean]
        Number
    End Enum

    <Flags>
    Public Enum FunctionSections
        None = 0
        [Function] = 1
        Real = 2
        Value = 4
        Plot = 8
    End Enum

    ''' <summary>The worksheet document.</summary>
    Public Class DocumentParams
        Public Property FileName As String
    End Class

    ''' <summary>The contract between the host and a plug-in that evaluates terms.</summary>
    Public Interface IPlugin
        Inherits IDisposable
        Sub Initialize()
        Function GetTermsHandled(sessionProfile As SessionProfile) As TermInfo()
        Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean
    End Interface

    Public NotInheritable Class Converter
        ''' <summary>Puts the session's decimal symbol and argument separator in place of the standard ones.</summary>
        Public Shared Function CorrectExpressionString(text As String, fromDecimal As Char, toDecimal As Char, fromSeparator As Char, toSeparator As Char) As String
            Return New String(text.Select(Function(c) If(c = fromDecimal, toDecimal, If(c = fromSeparator, toSeparator, c))).ToArray())
        End Function
    End Class

    Public NotInheritable Class TermsConverter
        ''' <summary>The stand-in keeps texts as written, so there is nothing to decode.</summary>
        Public Shared Function DecodeText(text As String) As String
            Return text
        End Function
    End Class

End Namespace
