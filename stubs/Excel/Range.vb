' Stand-in for Excel, the program that the plug-in automates (Microsoft.Office.Interop.Excel):
' a block of cells, read and written through EPPlus, and its picture.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports OfficeOpenXml

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlPictureAppearance
        xlScreen = 1
        xlPrinter = 2
    End Enum

    Public Enum XlCopyPictureFormat
        xlPicture = -4147
        xlBitmap = 2
    End Enum

    Public Class Range
        Private ReadOnly _sheet As ExcelWorksheet
        Private ReadOnly _top, _left, _bottom, _right As Integer

        Friend Sub New(sheet As ExcelWorksheet, top As Integer, left As Integer, bottom As Integer, right As Integer)
            _sheet = sheet
            _top = top
            _left = left
            _bottom = bottom
            _right = right
        End Sub

        Public ReadOnly Property Row As Integer
            Get
                Return _top
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return _left
            End Get
        End Property

        ''' <summary>The cell at row and column counted from this range's first cell.</summary>
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Range
            Get
                Return New Range(_sheet, _top + row - 1, _left + column - 1, _top + row - 1, _left + column - 1)
            End Get
        End Property

        Public Function Resize(rows As Integer, columns As Integer) As Range
            Return New Range(_sheet, _top, _left, _top + rows - 1, _left + columns - 1)
        End Function

        Public ReadOnly Property Rows As List(Of Range)
            Get
                Return Enumerable.Range(_top, _bottom - _top + 1).Select(Function(r) New Range(_sheet, r, _left, r, _right)).ToList()
            End Get
        End Property

        Public ReadOnly Property Columns As List(Of Range)
            Get
                Return Enumerable.Range(_left, _right - _left + 1).Select(Function(c) New Range(_sheet, _top, c, _bottom, c)).ToList()
            End Get
        End Property

        ''' <summary>
        ''' One cell's value, or a 1-based two-dimensional array for several; numbers as Double,
        ''' empty cells Nothing. Formulas are recalculated first.
        ''' </summary>
        Public Property Value As Object
            Get
                _sheet.Workbook.Calculate()
                If _top = _bottom AndAlso _left = _right Then Return CellValue(_top, _left)
                Dim values = Array.CreateInstance(GetType(Object), {_bottom - _top + 1, _right - _left + 1}, {1, 1})
                For r As Integer = _top To _bottom
                    For c As Integer = _left To _right
                        values.SetValue(CellValue(r, c), r - _top + 1, c - _left + 1)
                    Next
                Next
                Return values
            End Get
            Set(value As Object)
                Formula = value
            End Set
        End Property

        ''' <summary>Sets every cell from a value or from a two-dimensional array; a text starting with = is a formula.</summary>
        Public WriteOnly Property Formula As Object
            Set(value As Object)
                Dim values = TryCast(value, Object(,))
                For r As Integer = _top To _bottom
                    For c As Integer = _left To _right
                        Dim cellValue As Object = If(values Is Nothing, value, values(values.GetLowerBound(0) + r - _top, values.GetLowerBound(1) + c - _left))
                        Dim text = TryCast(cellValue, String)
                        If text IsNot Nothing AndAlso text.StartsWith("=") Then
                            _sheet.Cells(r, c).Formula = text.Substring(1)
                        Else
                            _sheet.Cells(r, c).Formula = Nothing
                            _sheet.Cells(r, c).Value = cellValue
                        End If
                    Next
                Next
            End Set
        End Property

        Private Function CellValue(r As Integer, c As Integer) As Object
            Dim value = _sheet.Cells(r, c).Value
            If value Is Nothing OrElse TypeOf value Is String OrElse TypeOf value Is Boolean Then Return value
            Return CDbl(value)
        End Function

        ''' <summary>Width in points: Excel's column width counts 7-pixel digits, at 96 pixels per inch.</summary>
        Public ReadOnly Property Width As Double
            Get
                Return Enumerable.Range(_left, _right - _left + 1).Sum(Function(c) Math.Round(_sheet.Column(c).Width * 7) * 0.75)
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Enumerable.Range(_top, _bottom - _top + 1).Sum(Function(r) _sheet.Row(r).Height)
            End Get
        End Property

        ''' <summary>Excel selects the range; the stand-in shows no selection.</summary>
        Public Sub [Select]()
        End Sub

        ''' <summary>
        ''' Puts the range's picture on the clipboard at its size (points at 96 dpi): with xlBitmap a
        ''' bitmap of its cells' grid and texts, with xlPicture an enhanced metafile, which stays
        ''' blank since libgdiplus records no drawing into one. Screen and printer look the same.
        ''' </summary>
        Private Const PixelsPerPoint As Double = 96 / 72

        Public Sub CopyPicture(appearance As XlPictureAppearance, format As XlCopyPictureFormat)
            Dim size As New SizeF(CSng(Width * PixelsPerPoint), CSng(Height * PixelsPerPoint))
            If format = XlCopyPictureFormat.xlPicture Then
                Using reference As New Bitmap(1, 1), g = Graphics.FromImage(reference)
                    Dim hdc = g.GetHdc()
                    Clipboard.SetMetafile(New Metafile(hdc, New RectangleF(PointF.Empty, size), MetafileFrameUnit.Pixel))
                    g.ReleaseHdc(hdc)
                End Using
                Return
            End If
            _sheet.Workbook.Calculate()
            Dim picture As New Bitmap(CInt(size.Width), CInt(size.Height))
            Using g = Graphics.FromImage(picture), font As New Font(FontFamily.GenericSansSerif, 8)
                g.Clear(Color.White)
                Dim y As Single = 0
                For Each line In Rows
                    Dim x As Single = 0
                    Dim lineHeight = CSng(line.Height * PixelsPerPoint)
                    For Each cell In line.Columns
                        Dim box As New RectangleF(x, y, CSng(cell.Width * PixelsPerPoint), lineHeight)
                        g.DrawRectangle(Pens.LightGray, box.X, box.Y, box.Width, box.Height)
                        g.DrawString(_sheet.Cells(cell.Row, cell.Column).Text, font, Brushes.Black, box)
                        x += box.Width
                    Next
                    y += lineHeight
                Next
            End Using
            Clipboard.SetImage(picture)
        End Sub
    End Class

End Namespace
