' Plain stand-in for the ComponentOne VSPrinter 8 ActiveX print-preview control (AxVSPrinter8Lib.AxVSPrinter
' and the VSPrinter8Lib enums), which is a renderer and printer that cannot be had here. It keeps the
' document the code builds (paragraphs, tables, text at a position, pages and overlays) in twips, shows
' PreviewPage, writes the HTML export at EndDoc and prints the pages through System.Drawing.Printing.
Imports System.ComponentModel
Imports System.Drawing.Printing

Namespace VSPrinter8Lib
    Public Enum TextAlignSettings
        taLeftTop = 0 : taRightTop = 1 : taCenterTop = 2 : taJustTop = 3
        taLeftMiddle = 4 : taRightMiddle = 5 : taCenterMiddle = 6 : taJustMiddle = 7
        taLeftBottom = 8 : taRightBottom = 9 : taCenterBottom = 10 : taJustBottom = 11
        taLeftBaseline = 12 : taRightBaseline = 13 : taCenterBaseline = 14 : taJustBaseline = 15
    End Enum
    Public Enum OrientationSettings
        orPortrait = 0
        orLandscape = 1
    End Enum
    Public Enum TableBorderSettings
        tbNone = 0
        tbAll = 7
    End Enum
    Public Enum PageBorderSettings
        pbNone = 0
        pbTopBottom = 5
    End Enum
    <Flags> Public Enum NavBarSettings
        pbNone = 0
        pbMenu = 1
        pbVScrollBar = 2
    End Enum
    Public Enum PrintDialogSettings
        pdPrint = 0
        pdPrinter = 2
    End Enum
    Public Enum ExportFormatSettings
        exFormatNone = 0
        exFormatHTML = 1
    End Enum
End Namespace

Namespace AxVSPrinter8Lib
    Public Class AxVSPrinter
        Inherits ScrollableControl
        Implements ISupportInitialize
        ''' <summary>
        ''' Pages are always A4 here, whatever printer Device names, where VSPrinter takes the paper
        ''' size from the printer.
        ''' </summary>
        Private Const A4Width As Integer = 11906, A4Height As Integer = 16838

        ''' <summary>One thing drawn on a page, in twips: text in a box, a box border, or a picture.</summary>
        Private Class Piece
            Public Text As String, Box As Rectangle, Align As StringAlignment, VAlign As StringAlignment
            Public FontName As String, FontSize As Single, Bold As Boolean, Border As Boolean, Picture As Image
            Public Overlay As Boolean, Shade As Color = Color.Empty
        End Class

        Private ReadOnly mPages As New List(Of List(Of Piece))
        Private ReadOnly mHtml As New List(Of String)
        Private mTarget As Integer = -1
        Private mPreviewPage As Integer = 1
        Private mZoom As Integer = 100
        Private mColumn As Integer = 1
        Private mLineBottom As Integer

        Public Event StartDocEvent As EventHandler
        Public Event EndDocEvent As EventHandler

        Public Property OcxState As AxHost.State
        Public Property TableSep As String = "|;"
        Public Property FontName As String = "Tahoma"
        Public Property FontSize As Single = 10
        Public Property FontBold As Boolean
        Public Property TextAlign As VSPrinter8Lib.TextAlignSettings
        Public Property LineSpacing As Integer = 100
        Public Property SpaceBefore As Integer
        Public Property MarginTop As Integer = 1440
        Public Property MarginBottom As Integer = 1440
        Public Property MarginLeft As Integer = 1440
        Public Property MarginRight As Integer = 1440
        Public Property CurrentX As Integer
        Public Property CurrentY As Integer
        Public Property Orientation As VSPrinter8Lib.OrientationSettings
        Public Property Columns As Integer = 1
        Public Property DocName As String = ""
        Public Property ExportFile As String = ""
        Public Property ExportFormat As VSPrinter8Lib.ExportFormatSettings
        Public Property PhysicalPage As Boolean
        ''' <summary>
        ''' Preview is only stored here, so EndDoc never sends the pages to the printer. VSPrinter
        ''' prints the document straight away when Preview is False.
        ''' </summary>
        Public Property Preview As Boolean = True
        Public Property TableBorder As VSPrinter8Lib.TableBorderSettings = VSPrinter8Lib.TableBorderSettings.tbAll
        ''' <summary>
        ''' PageBorder, NavBar, LargeChangeVert and PhysicalPage are only stored here and change
        ''' nothing in the pages or the preview.
        ''' </summary>
        Public Property PageBorder As VSPrinter8Lib.PageBorderSettings
        Public Property LargeChangeVert As Integer
        Public Property NavBar As VSPrinter8Lib.NavBarSettings
        Public Property X1 As Integer
        Public Property Y1 As Integer
        Public Property X2 As Integer
        Public Property Y2 As Integer
        Public Property Device As String = New PrinterSettings().PrinterName

        Public Sub New()
            BackColor = Color.Gray
            DoubleBuffered = True
            AutoScroll = True
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public ReadOnly Property PaperWidth As Integer
            Get
                Return A4Width
            End Get
        End Property
        Public ReadOnly Property PageWidth As Integer
            Get
                Return If(Orientation = VSPrinter8Lib.OrientationSettings.orLandscape, A4Height, A4Width)
            End Get
        End Property
        Public ReadOnly Property PageHeight As Integer
            Get
                Return If(Orientation = VSPrinter8Lib.OrientationSettings.orLandscape, A4Width, A4Height)
            End Get
        End Property
        Public ReadOnly Property PageCount As Integer
            Get
                Return mPages.Count
            End Get
        End Property

        Public Property Zoom As Integer
            Get
                Return mZoom
            End Get
            Set(value As Integer)
                mZoom = value : UpdatePreview()
            End Set
        End Property

        Public Property PreviewPage As Integer
            Get
                Return mPreviewPage
            End Get
            Set(value As Integer)
                mPreviewPage = Math.Max(1, Math.Min(value, Math.Max(1, mPages.Count))) : UpdatePreview()
            End Set
        End Property

        Public Property CurrentColumn As Integer
            Get
                Return mColumn
            End Get
            Set(value As Integer)
                mColumn = value : CurrentY = MarginTop
            End Set
        End Property

        Private ReadOnly Property ColumnWidth As Integer
            Get
                Return (PageWidth - MarginLeft - MarginRight) \ Math.Max(1, Columns)
            End Get
        End Property
        Private ReadOnly Property ColumnLeft As Integer
            Get
                Return MarginLeft + (mColumn - 1) * ColumnWidth
            End Get
        End Property

        ''' <summary>A line of the current font (Latin and Chinese), times LineSpacing.</summary>
        Private ReadOnly Property LineHeight As Integer
            Get
                Return CInt(Measure("日Ag").Height * Math.Max(LineSpacing, 100) / 100)
            End Get
        End Property

        ''' <summary>The size of a line of text in the current font, in twips (measured ten times as large, so screen pixels don't round it).</summary>
        Private Function Measure(text As String) As SizeF
            Using f As New Font(FontName, FontSize * 10, If(FontBold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Point),
                  bmp As New Bitmap(1, 1), g = Graphics.FromImage(bmp)
                Dim s = g.MeasureString(text, f)
                Return New SizeF(s.Width * 144 / g.DpiX, s.Height * 144 / g.DpiY)
            End Using
        End Function

        Public Sub StartDoc()
            mPages.Clear() : mHtml.Clear()
            mPages.Add(New List(Of Piece))
            mColumn = 1 : mTarget = -1 : mLineBottom = 0
            CurrentX = MarginLeft : CurrentY = MarginTop
            RaiseEvent StartDocEvent(Me, EventArgs.Empty)
        End Sub

        Public Sub NewPage()
            mPages.Add(New List(Of Piece))
            mColumn = 1 : CurrentY = MarginTop : CurrentX = MarginLeft : mLineBottom = 0
        End Sub

        Public Sub EndDoc()
            RaiseEvent EndDocEvent(Me, EventArgs.Empty)
            If ExportFile <> "" AndAlso ExportFormat = VSPrinter8Lib.ExportFormatSettings.exFormatHTML Then
                Using w As New IO.StreamWriter(ExportFile.Replace("\", IO.Path.DirectorySeparatorChar), False, System.Text.Encoding.Default)
                    w.WriteLine("<HTML>")
                    w.WriteLine("<HEAD>")
                    w.WriteLine("<TITLE>" & Net.WebUtility.HtmlEncode(DocName) & "</TITLE>")
                    w.WriteLine("</HEAD>")
                    w.WriteLine("<BODY>")
                    For Each line In mHtml
                        w.WriteLine(line)
                    Next
                    w.WriteLine("</BODY>")
                    w.WriteLine("</HTML>")
                End Using
            End If
            mPreviewPage = 1 : UpdatePreview()
        End Sub

        ''' <summary>
        ''' Moves to the next column or page when h more twips do not fit above the bottom margin;
        ''' True when it moved.
        ''' </summary>
        Private Function Room(h As Integer) As Boolean
            If mTarget >= 0 OrElse CurrentY + h <= PageHeight - MarginBottom Then Return False
            If mColumn < Columns Then
                CurrentColumn = mColumn + 1
            Else
                NewPage()
            End If
            Return True
        End Function

        Private Function Add(text As String, box As Rectangle, align As StringAlignment, valign As StringAlignment) As Piece
            Dim p As New Piece With {.Text = text, .Box = box, .Align = align, .VAlign = valign, .FontName = FontName,
                                     .FontSize = FontSize, .Bold = FontBold, .Overlay = mTarget >= 0}
            If mPages.Count = 0 Then mPages.Add(New List(Of Piece))
            mPages(If(mTarget >= 0, mTarget, mPages.Count - 1)).Add(p)
            Return p
        End Function

        Private Function HAlign() As StringAlignment
            ' Only the horizontal part of TextAlign is used: taCenterMiddle = 6 gives 6 Mod 4 = 2,
            ' so it is centred. The justified settings (3, 7, 11, 15) fall to Case Else and print
            ' left-aligned, so VSPrinter's vertical alignment and justification are not done here.
            Select Case CInt(TextAlign) Mod 4
                Case 1 : Return StringAlignment.Far
                Case 2 : Return StringAlignment.Center
                Case Else : Return StringAlignment.Near
            End Select
        End Function

        ''' <summary>
        ''' Each line of the text is a paragraph across the current column; the first goes on after
        ''' text that CtlText put on the line at CurrentY.
        ''' </summary>
        Public WriteOnly Property Paragraph As String
            Set(value As String)
                ' Text is not wrapped here. Each line of the value becomes one line of output,
                ' clipped at the column edge when drawn, where VSPrinter wraps a paragraph to the
                ' column width.
                For Each line In CStr(value).Split({vbCrLf, vbLf}, StringSplitOptions.None)
                    If mLineBottom <= CurrentY Then
                        Room(SpaceBefore + LineHeight)
                        CurrentY += SpaceBefore : CurrentX = ColumnLeft
                    End If
                    Add(line, New Rectangle(CurrentX, CurrentY, ColumnLeft + ColumnWidth - CurrentX, LineHeight), HAlign(), StringAlignment.Center)
                    CurrentY = Math.Max(CurrentY + LineHeight, mLineBottom)
                    CurrentX = ColumnLeft : mLineBottom = 0
                    If mTarget < 0 Then mHtml.Add("<P>" & Net.WebUtility.HtmlEncode(line) & "</P>")
                Next
            End Set
        End Property

        ''' <summary>
        ''' A line of text from CurrentY down: left-aligned at CurrentX, which moves to its end, or
        ''' centred or right-aligned between the margins.
        ''' </summary>
        Public WriteOnly Property CtlText As String
            Set(value As String)
                Dim a = HAlign(), h = CInt(Measure("日Ag").Height)
                Dim left = If(a = StringAlignment.Near, CurrentX, MarginLeft)
                Add(CStr(value), New Rectangle(left, CurrentY, PageWidth - MarginRight - left, h), a, StringAlignment.Center)
                If a = StringAlignment.Near Then CurrentX += CInt(Measure(CStr(value)).Width)
                mLineBottom = Math.Max(mLineBottom, CurrentY + h)
                If mTarget < 0 Then mHtml.Add("<P>" & Net.WebUtility.HtmlEncode(CStr(value)) & "</P>")
            End Set
        End Property

        ''' <summary>Draws the picture into the box X1,Y1 - X2,Y2.</summary>
        Public WriteOnly Property Picture As Image
            Set(value As Image)
                If value Is Nothing Then Exit Property
                Add("", Rectangle.FromLTRB(X1, Y1, X2, Y2), StringAlignment.Near, StringAlignment.Near).Picture = value
            End Set
        End Property

        ''' <summary>
        ''' Adds the body rows (and the header rows when not appended to the previous table) as a table;
        ''' the header rows are printed again above the rows that a page or column break moves on.
        ''' The format holds one column a field: an alignment mark (&lt; ^ &gt;) and a width in twips.
        ''' A shade is a Color or an OLE colour number.
        ''' </summary>
        Public Sub AddTable(format As Object, header As Object, Optional body As Object = "", Optional headerShade As Object = Nothing,
                            Optional bodyShade As Object = Nothing, Optional addToPrevious As Object = False)
            Dim colSep = TableSep.Chars(0), rowSep = TableSep.Chars(1)
            Dim fmt = CStr(format).TrimEnd(rowSep).Split(colSep)
            Dim append = TypeOf addToPrevious Is Boolean AndAlso CBool(addToPrevious)
            Dim heads = CStr(header).Split(rowSep).Where(Function(r) r.Trim() <> "").ToList()
            If append AndAlso mHtml.Count > 0 AndAlso mHtml(mHtml.Count - 1) = "</TABLE>" Then
                mHtml.RemoveAt(mHtml.Count - 1)
            Else
                mHtml.Add("<TABLE BORDER=1>")
            End If
            If Not append Then
                For Each r In heads
                    Room(LineHeight)
                    AddRow(fmt, r.Split(colSep), headerShade, True)
                Next
            End If
            For Each r In CStr(body).Split(rowSep).Where(Function(x) x.Trim() <> "")
                If Room(LineHeight) Then
                    For Each h In heads
                        AddRow(fmt, h.Split(colSep), headerShade, False)
                    Next
                End If
                AddRow(fmt, r.Split(colSep), bodyShade, True)
            Next
            mHtml.Add("</TABLE>")
        End Sub

        ''' <summary>One table row at CurrentY, each cell in its column; html adds it to the HTML export.</summary>
        Private Sub AddRow(fmt() As String, cells() As String, shade As Object, html As Boolean)
            Dim x = ColumnLeft, h = LineHeight
            Dim tr As New System.Text.StringBuilder("<TR>")
            For c = 0 To fmt.Length - 1
                Dim f = fmt(c).Trim(), align = StringAlignment.Near
                If f.StartsWith(">") Then align = StringAlignment.Far
                If f.StartsWith("^") Then align = StringAlignment.Center
                ' Only the alignment mark and the width are used; the other format marks are
                ' stripped and have no effect here. Every row is one line high, with the cell text
                ' clipped rather than wrapped as VSPrinter does.
                Dim w = CInt(Val(f.TrimStart("<"c, ">"c, "^"c, "=", "+"c, "~"c, "!"c)))
                Dim text = If(c < cells.Length, cells(c), "")
                Dim p = Add(text, New Rectangle(x, CurrentY, w, h), align, StringAlignment.Center)
                p.Border = TableBorder <> VSPrinter8Lib.TableBorderSettings.tbNone
                If TypeOf shade Is Color Then p.Shade = CType(shade, Color)
                If TypeOf shade Is Integer Then p.Shade = ColorTranslator.FromOle(CInt(shade))
                tr.Append("<TD>" & Net.WebUtility.HtmlEncode(text) & "</TD>")
                x += w
            Next
            If html Then mHtml.Add(tr.Append("</TR>").ToString())
            CurrentY += h
        End Sub

        Public Sub StartOverlay(page As Integer)
            mTarget = page - 1
        End Sub

        Public Sub EndOverlay()
            mTarget = -1
        End Sub

        Public ReadOnly Property NDevices As Integer
            Get
                Return PrinterSettings.InstalledPrinters.Count
            End Get
        End Property

        Public ReadOnly Property Devices(index As Integer) As String
            Get
                Return PrinterSettings.InstalledPrinters(index)
            End Get
        End Property

        ''' <summary>Shows the printer dialog; the printer picked becomes Device. False when cancelled.</summary>
        Public Function PrintDialog(setting As VSPrinter8Lib.PrintDialogSettings) As Boolean
            ' The setting argument is ignored here, so pdPrinter shows the same print dialog as
            ' pdPrint. Only the chosen printer is kept; copies and page range picked in the dialog
            ' are dropped.
            Using dlg As New PrintDialog()
                dlg.PrinterSettings.PrinterName = Device
                If dlg.ShowDialog() <> DialogResult.OK Then Return False
                Device = dlg.PrinterSettings.PrinterName
                Return True
            End Using
        End Function

        ''' <summary>Prints pages fromPage..toPage (all when 0) to Device.</summary>
        Public Sub PrintDoc(Optional showDialog As Boolean = False, Optional fromPage As Integer = 0, Optional toPage As Integer = 0)
            If showDialog AndAlso Not PrintDialog(VSPrinter8Lib.PrintDialogSettings.pdPrint) Then Exit Sub
            If fromPage < 1 Then fromPage = 1
            If toPage < 1 OrElse toPage > mPages.Count Then toPage = mPages.Count
            Dim page = fromPage
            Using doc As New PrintDocument()
                doc.DocumentName = DocName
                doc.PrinterSettings.PrinterName = Device
                doc.DefaultPageSettings.Landscape = Orientation = VSPrinter8Lib.OrientationSettings.orLandscape
                AddHandler doc.PrintPage, Sub(s, e)
                                              ' the page as the preview shows it, drawn three times as fine
                                              e.Graphics.PageUnit = GraphicsUnit.Point
                                              ' Each page goes to the printer as a bitmap at 288
                                              ' dpi (96 times 3), not as the vector text and lines
                                              ' that VSPrinter prints.
                                              Using bmp = PageImage(page, 3)
                                                  e.Graphics.DrawImage(bmp, 0, 0, PageWidth / 20.0F, PageHeight / 20.0F)
                                              End Using
                                              page += 1
                                              e.HasMorePages = page <= toPage
                                          End Sub
                doc.Print()
            End Using
        End Sub

        ''' <summary>
        ''' A page as a picture at 96 dpi times scale: a white sheet with each piece in its box, the
        ''' text clipped to its box less a margin on either side.
        ''' </summary>
        Private Function PageImage(page As Integer, scale As Single) As Bitmap
            Const k As Single = 96 / 1440.0F
            Dim bmp As New Bitmap(CInt(PageWidth * k * scale), CInt(PageHeight * k * scale))
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.ScaleTransform(scale, scale)
                For Each p In If(page >= 1 AndAlso page <= mPages.Count, mPages(page - 1), New List(Of Piece))
                    Dim box As New RectangleF(p.Box.X * k, p.Box.Y * k, p.Box.Width * k, p.Box.Height * k)
                    If p.Picture IsNot Nothing Then g.DrawImage(p.Picture, box) : Continue For
                    If p.Shade <> Color.Empty Then
                        Using b As New SolidBrush(p.Shade) : g.FillRectangle(b, box) : End Using
                    End If
                    If p.Border Then g.DrawRectangle(Pens.Black, box.X, box.Y, box.Width, box.Height)
                    Dim inner As New RectangleF(box.X + 40 * k, box.Y, box.Width - 80 * k, box.Height)
                    If inner.Width <= 0 Then Continue For
                    Using f As New Font(p.FontName, p.FontSize, If(p.Bold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Point),
                          sf As New StringFormat With {.Alignment = p.Align, .LineAlignment = p.VAlign, .FormatFlags = StringFormatFlags.NoWrap}
                        g.DrawString(p.Text, f, Brushes.Black, inner, sf)
                    End Using
                Next
            End Using
            Return bmp
        End Function

        Private ReadOnly Property ZoomScale As Single
            Get
                Return CSng(mZoom / 100.0 * 96 / 1440)
            End Get
        End Property

        Private Sub UpdatePreview()
            AutoScrollMinSize = New Size(CInt(PageWidth * ZoomScale) + 20, CInt(PageHeight * ZoomScale) + 20)
            Invalidate()
        End Sub

        ''' <summary>Shows PreviewPage scaled by Zoom: the page drawn at 100%, so the text keeps the widths it was laid out with.</summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            g.TranslateTransform(AutoScrollPosition.X + 10, AutoScrollPosition.Y + 10)
            Using bmp = PageImage(mPreviewPage, 1)
                g.DrawImage(bmp, 0, 0, bmp.Width * mZoom / 100.0F, bmp.Height * mZoom / 100.0F)
            End Using
        End Sub
    End Class
End Namespace
