' Provides the excel worksheet function, which reads or writes Excel ranges through links of the
' form [Book.xlsx]Sheet!Range and also answers a few control words. TryEvaluateExpression takes
' the link from the last argument and handles cmd, ?, help, show, hide and quit directly. It then
' expands {name} placeholders with Substitute and splits the link into file, sheet and range. With
' one argument the range is read; with two, the first argument is written there.
Imports System.IO
Imports System.Text.RegularExpressions

Imports SMath.Math
Imports SMath.Math.Numeric
Imports SMath.Manager
Imports System.Globalization

Namespace Links
<Computable("excel", New Integer() {1, 2})> Public Class excel : Implements IComputable
  '{locale definitions} Begin
  Private ReadOnly _description As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
    {"ENG", "read/write cells"},
    {"RUS", "чтение/запись ячеек"},
    {"UKR", "чтение/запись ячеек"},
    {"BEL", "чтение/запись ячеек"}
  }
  '{locale definitions} End

  ''' <summary>
  ''' Процедуры замены
  ''' </summary>
  Private Sub Substitute(context As Store, ByRef result As String)
    ' This is a writable copy of the invariant culture with its decimal separator set to the
    ' program's standard symbol. Numbers inserted into the link are therefore formatted the same
    ' way whatever the system locale is.
    Dim DS As New CultureInfo("")
    DS.NumberFormat.NumberDecimalSeparator = GlobalProfile.DecimalSymbolStandard.ToString

    Dim placeholderRgx As Regex = New Regex("\{\s*\w+\s*\}", RegexOptions.Compiled)
    Dim pattern = TermsConverter.DecodeText(result)

    ' The loop keeps the unprocessed remainder in pattern and the finished text in result. For
    ' "a{x}b" with x = 2.5, pattern becomes "a2.5b" and "a2.5" moves to result. Pattern then
    ' becomes "b", and the final result is "a2.5b". Because the processed part is cut off,
    ' inserted text is never rescanned by this loop.
    result = String.Empty
    Dim match_ As Match = placeholderRgx.Match(pattern)
    While match_.Success

      ' получаем сам текст
      Dim replacement As String = pattern.Substring(match_.Index, match_.Length)
      Dim tempres As TNumber

      ' пробуем вычислить значение
      Try
        ' The braces are stripped and the inner name is evaluated in the document's context. If
        ' evaluation fails, the catch leaves replacement as the original placeholder text, which
        ' is copied unchanged while scanning moves past it.
        tempres = Computation.NumericCalculation(New Entry(replacement.Trim(New Char() {"{"c, "}"c})), context)

        ' проверяем что результат получился тексовый
        If TypeOf tempres.obj Is TDouble Then
          Dim tempresd = DirectCast(tempres.obj, TDouble)

          ' A text value that itself contains placeholders is unquoted and expanded recursively
          ' before it is inserted.
          If tempresd.isText AndAlso placeholderRgx.IsMatch(TermsConverter.DecodeText(tempresd.Text)) Then
            Dim replacecontent As String = TermsConverter.DecodeText(tempresd.Text).Trim(New Char() {""""c})
            Substitute(context, replacecontent)
            replacement = replacecontent
          Else
            If tempresd.isText Then
              replacement = TermsConverter.DecodeText(tempresd.Text).Trim(New Char() {""""c})
            Else
              replacement = tempresd.ToDouble.ToString(DS)
            End If
          End If

        ElseIf TypeOf tempres.obj Is TFraction Then
          replacement = CType(tempres.obj, TFraction).ToDouble.ToString(DS)
        End If
      Catch
        ' пропускаем обработку в случае ошибки
      End Try

      pattern = pattern.Remove(match_.Index, match_.Length).Insert(match_.Index, replacement)
      result = result & pattern.Substring(0, match_.Index + replacement.Length)

      pattern = pattern.Substring(match_.Index + replacement.Length)
      match_ = placeholderRgx.Match(pattern)
    End While
    result = result & pattern

  End Sub

  Public Function GetTermInfo(term As Term, lang As String) As TermInfo Implements IComputable.GetTermInfo
    Dim desc As String = _description(If(_description.ContainsKey(lang), lang, "ENG"))
    Dim sects As New List(Of ArgumentSections) From {ArgumentSections.Argument}

    ' The attribute registers one and two arguments. Two arguments mean (value,link) and get a
    ' second argument section; one argument means (cmd|link).
    If term.ArgsCount = 2 Then
      desc = "(value,link) " + desc
      sects.Add(ArgumentSections.Argument)
    Else
      desc = "(cmd|link) " + desc
    End If
    Return New TermInfo(term.Text, term.Type, desc, _
        FunctionSections.Function, _
        True, sects.ConvertAll(Function(x) New ArgumentInfo(x, True)).ToArray)
  End Function

  Public Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean Implements IComputable.TryEvaluateExpression


    result = New Entry("0")

    Dim link = value.Items(value.Items.Length - 1).ToString(context)

    '{cmd} Begin
    If link.Equals("cmd") Then
      ' show command help
      result = New Entry("""?|help|show|hide|quit|close""")
      Return True
    End If
    '{cmd} End

    '{?} Begin
    If link.Equals("?") Or link.Equals("help") Then
      ' show command help
      Dim strMsg As String() = {value.Text & "(cmd|link)",
                                  value.Text & "(value,link)"}

      result = New Entry("""" & String.Join(Environment.NewLine, strMsg) & """")
      Return True
    End If
    '{?} End

    '{excel_show} Begin
    If link.Equals("show") Then
      Globals.Visible = True
      Utils.ExcelShow()
      result = New Entry(1)
      Return True
    End If
    '{excel_show} End

    '{excel_hide} Begin
    If link.Equals("hide") Then
      Globals.Visible = False
      Utils.ExcelShow()
      result = New Entry(1)
      Return True
    End If
    '{excel_hide} End

    '{excel_quit} Begin
    If link.Equals("quit") Then
      Globals.Excel?.Quit()
      result = New Entry(1)
      Return True
    End If
    '{excel_quit} End

    '{link analysis} Begin
    ' checking brackets
    Dim placeholderRgx As New Regex("\{\s*\w+\s*\}", RegexOptions.Compiled)

    ' при наличии составных частей (те, которые в фигурных скобках) начинаем их раскрытие
    If placeholderRgx.IsMatch(link) Then
      Substitute(context, link)
    End If

    Dim filePath As String = link
    Dim address As String = String.Empty

    '[Book.xlsx]Sheet!A1:A10
    If New Regex("\[.*\]").IsMatch(filePath) Then
      ' "'C:\dir\[Book.xlsx]Sheet 1'!A1" splits into "'C:\dir\", "Book.xlsx" and "Sheet 1'!A1".
      ' Dropping the apostrophes gives the file C:\dir\Book.xlsx and the address "Sheet 1!A1".
      ' Without brackets the address stays empty.
      Dim temp As String() = filePath.Split(New Char() {"["c, "]"c})
      ' join file
      filePath = Path.Combine(temp(0).Replace("'", ""), temp(1))
      address = temp(2).Replace("'", "")
    End If
    '{link analysis} End

    filePath = Environment.ExpandEnvironmentVariables(filePath)
    '{close command} Begin
    If filePath.StartsWith("close:") Then
      ' Once the prefix is removed, a relative path is resolved against the folder of the current
      ' document, which requires the context to be a DocumentParams. The workbook is closed
      ' without saving.
      filePath = filePath.Replace("close:", "")
      filePath = If(Path.IsPathRooted(filePath), filePath, Path.Combine(Path.GetDirectoryName(DirectCast(context, DocumentParams).FileName), filePath))
      If Not File.Exists(filePath) Then
        Throw New Exception(String.Format("File doesn't exist: {0}", filePath))
      End If
      Dim wb = Utils.OpenWorkbook(filePath)
      If wb IsNot Nothing Then wb.Close(saveChanges:=False)
      result = New Entry(1)
      Return True
    End If
    '{close commnad} End

    '{excel_read} Begin
    If Not address.Contains("!") Then
      ' Without a sheet-qualified address there is nothing to read or write, so False is returned
      ' with result still 0.
      Return False
    End If

    ' "Sheet1!A1:B2" gives sheet "Sheet1" and range "A1:B2"; text after a second "!" is ignored.
    Dim temp2 As String() = address.Split(New Char() {"!"c})
    Dim sheet As String = temp2(0)
    Dim expr As String = temp2(1)
    ' проверяем наличие файла
    filePath = If(Path.IsPathRooted(filePath), filePath, Path.Combine(Path.GetDirectoryName(DirectCast(context, DocumentParams).FileName), filePath))
    If Not File.Exists(filePath) Then
      Throw New Exception(String.Format("File doesn't exist: {0}", filePath))
    End If

    If value.Items.Length = 1 Then
      ' чтение значения из файла
      Dim dataInEntry = Utils.OpenWorksheet(filePath, sheet).Range(expr).ToEntry
      result = Computation.Preprocessing(dataInEntry, context)
      Return True
    End If

    If value.Items.Length = 2 Then
      ' запись значения в файл
      Dim input = value.Items(0).ToTNumber(context)

      With Utils.OpenWorksheet(filePath, sheet)
        ' A matrix becomes a two-dimensional cell array and a scalar a single cell. The range is
        ' resized from its top-left cell to that size, so a 3×2 matrix written to C5 fills C5:D7.
        Dim output = If(TypeOf input.obj Is TMatrix, DirectCast(input.obj, TMatrix).ToCell, input.ToCell)
        .Range(expr).Resize(output.GetLength(0), output.GetLength(1)).Formula = output
      End With

      ' A worksheet variable named excel can hold options as text. "save:yes" saves the workbook
      ' and "quit:yes" quits Excel; each is checked separately, with saving first.
      Dim settings As New Entry("excel")

      '{excel_settings}
      If context.IsDefined(settings) Then
        '#CHANGE 2.1.8216
        If settings.ToString(context).Contains("save:yes") Then
          Utils.OpenWorkbook(filePath)?.Save()
        End If
        '#ENDCHANGE

        '{excel_quit}
        If settings.ToString(context).Contains("quit:yes") Then
          Globals.Excel?.Quit()
        End If
      End If

      result = New Entry(1)
      Return True
    End If
    '{excel_read} End
    Return False
  End Function

  Public Function NumericEvaluation(value As Term, args As TNumber(), ByRef result As TNumber) As Boolean Implements IComputable.NumericEvaluation
    Return True
  End Function

End Class
End Namespace
