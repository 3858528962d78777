Imports System.Reflection
Imports SMath.Manager
Imports SMath.Math

''' <summary>
''' The plug-in that the worksheet program loads. It registers one instance of each Computable
''' class of this assembly under its name for each argument count it lists, and hands it the
''' entries that match.
''' </summary>
Public Class Plugin
    Implements IPlugin

    Private ReadOnly _terms As New List(Of Term)
    Private ReadOnly _functions As New Dictionary(Of String, IComputable)

    Public Sub Initialize() Implements IPlugin.Initialize
        For Each type In GetType(Plugin).Assembly.GetTypes()
            Dim computable = type.GetCustomAttribute(Of ComputableAttribute)()
            If computable Is Nothing OrElse Not GetType(IComputable).IsAssignableFrom(type) Then Continue For
            Dim instance = DirectCast(Activator.CreateInstance(type), IComputable)
            For Each count In computable.ArgumentCounts
                _terms.Add(New Term(computable.Name, If(count = 0, TermType.Operand, TermType.Function), count))
                _functions.Add(Key(computable.Name, count), instance)
            Next
        Next
    End Sub

    Public Function GetTermsHandled(sessionProfile As SessionProfile) As TermInfo() Implements IPlugin.GetTermsHandled
        Return _terms.Select(Function(term) _functions(Key(term.Text, term.ArgsCount)).GetTermInfo(term, sessionProfile.CurrentLanguage.Abbr)).ToArray()
    End Function

    ''' <summary>Evaluates an entry whose name and argument count match a function; any other is left to the host.</summary>
    Public Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean Implements IPlugin.TryEvaluateExpression
        Dim handler As IComputable = Nothing
        If Not _functions.TryGetValue(Key(value.Text, value.Items.Length), handler) Then Return False
        Return handler.TryEvaluateExpression(value, context, result)
    End Function

    ''' <summary>A function is registered under its name and argument count.</summary>
    Private Shared Function Key(name As String, argsCount As Integer) As String
        Return name & "/" & argsCount
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>Writes the message as one line to standard error.</summary>
    Public Shared Sub LogError(message As String)
        Console.Error.WriteLine(message)
    End Sub
End Class
