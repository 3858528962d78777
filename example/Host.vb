Imports System.Text.RegularExpressions
Imports SMath.Manager
Imports SMath.Math

''' <summary>
''' Does for the plug-in what the worksheet program does. The first argument is the worksheet's
''' file; each further one is a line of it: name:=expression defines a name, any other line is
''' evaluated and printed. With no line it lists the plug-in's functions.
''' </summary>
Public Module Host

    Sub Main(args As String())
        Using plugin As IPlugin = New XLSXupdate.Functions.Plugin()
            plugin.Initialize()
            Dim worksheet As New Store With {.FileName = args(0)}
            If args.Length = 1 Then
                For Each term In plugin.GetTermsHandled(worksheet.SessionProfile)
                    Console.WriteLine($"{term.Text}, {term.Arguments.Length}, {term.Description}")
                Next
            End If
            For Each line In args.Skip(1)
                Try
                    Dim definition = Regex.Match(line, "^\s*(\w+)\s*:=(.*)$")
                    If definition.Success Then
                        worksheet.Define(definition.Groups(1).Value, Evaluate(plugin, New Entry(definition.Groups(2).Value), worksheet))
                    Else
                        Console.WriteLine($"{line} = {Evaluate(plugin, New Entry(line), worksheet)}")
                    End If
                Catch ex As Exception
                    Console.WriteLine($"{line}: {ex.Message}")
                End Try
            Next
        End Using
    End Sub

    ''' <summary>The plug-in evaluates what it handles, unless the worksheet defines the name; the host the rest.</summary>
    Private Function Evaluate(plugin As IPlugin, expression As Entry, worksheet As Store) As Entry
        Dim result As Entry = Nothing
        If worksheet.IsDefined(expression) OrElse Not plugin.TryEvaluateExpression(expression, worksheet, result) Then
            result = Computation.Preprocessing(expression, worksheet)
        End If
        Return result
    End Function

End Module
