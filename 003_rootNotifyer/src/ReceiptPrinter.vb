' Prints an order receipt as a single page on an 80 mm thermal roll using System.Drawing printing.
' PrintOrder checks that the named printer is installed and estimates a page height from the
' order's contents. It then prints one page whose PrintPage handler, DrawReceipt, lays out the
' header, customer fields, item rows, total and a QR code from top to bottom. Each drawing helper
' takes the current vertical position and returns the position below what it drew, so one running
' y threads through every call. All members are shared and the constructor is private.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports QRCoder

Public NotInheritable Class ReceiptPrinter
    ''' <summary>
    ''' Paper width is in hundredths of an inch, the unit PaperSize uses, so 315 is 3.15 inches,
    ''' about 80 mm.
    ''' </summary>
    Private Const ThermalPaperWidthHundredthsInch As Integer = 315
    ''' <summary>
    ''' These offsets are applied in DrawReceipt: content starts 15 units left of the left margin
    ''' and is 5 units narrower than the margin bounds.
    ''' </summary>
    Private Const ReceiptXOffset As Single = -15
    Private Const ReceiptWidthAdjustment As Single = -5

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns false for a blank name. Otherwise it looks for the name among installed printers,
    ''' ignoring case.
    ''' </summary>
    Public Shared Function IsPrinterAvailable(printerName As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(printerName) AndAlso
            PrinterSettings.InstalledPrinters.Cast(Of String)().Any(
                Function(name) String.Equals(name, printerName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shared Sub PrintOrder(order As OrderNotification, printerName As String)
        If order Is Nothing Then
            Throw New ArgumentNullException(NameOf(order))
        End If

        ' Checking first turns a missing printer into a readable error for the caller before any
        ' print job is created.
        If Not IsPrinterAvailable(printerName) Then
            Throw New InvalidOperationException("The selected printer is not available. Open Settings and choose another printer.")
        End If

        Using document = New PrintDocument()
            document.DocumentName = $"Order {order.Id}"
            document.PrinterSettings.PrinterName = printerName
            ' StandardPrintController sends the page to the printer without showing a progress
            ' dialog.
            document.PrintController = New StandardPrintController()
            document.DefaultPageSettings.Landscape = False
            ' The paper height comes from the order so that the receipt is laid out on one page.
            ' DrawReceipt always sets HasMorePages to False.
            document.DefaultPageSettings.PaperSize = CreateThermalPaperSize(order)
            document.DefaultPageSettings.Margins = New Printing.Margins(12, 12, 10, 10)
            ' With OriginAtMargins set, the drawing origin is the top-left margin corner, which is
            ' why DrawReceipt starts y at 0.
            document.OriginAtMargins = True

            ' The lambda captures the order. Print raises the handler synchronously before the
            ' Using block disposes the document.
            AddHandler document.PrintPage, Sub(sender, args) DrawReceipt(args, order)

            document.Print()
        End Using
    End Sub

    Private Shared Function CreateThermalPaperSize(order As OrderNotification) As PaperSize
        ' The height is a base value plus fixed steps per item, per item note and per non-blank
        ' customer, address, phone or order note line. For example, 3 items, 1 item note and 3
        ' visible lines give 430 + 102 + 22 + 66 = 620, which the clamp raises to 630. An empty
        ' item list still counts as one item.
        Dim itemCount = Math.Max(1, order.Items.Count)
        Dim noteCount = order.Items.Where(Function(item) Not String.IsNullOrWhiteSpace(item.Note)).Count()
        Dim textLines = New String() {order.Customer, order.Address, order.Phone, order.Note}
        Dim visibleTextLines = textLines.Count(Function(value) Not String.IsNullOrWhiteSpace(value))
        Dim height = 430 + (itemCount * 34) + (noteCount * 22) + (visibleTextLines * 22)

        ' The height is clamped to between 6.3 and 30 inches.
        height = Math.Max(630, Math.Min(3000, height))

        Return New PaperSize("80mm Thermal Receipt", ThermalPaperWidthHundredthsInch, height)
    End Function

    Private Shared Sub DrawReceipt(e As PrintPageEventArgs, order As OrderNotification)
        Dim gfx = e.Graphics
        If gfx Is Nothing Then
            Return
        End If

        ' On a printer, GraphicsUnit.Display means hundredths of an inch, the same unit as the
        ' paper and margins, so the layout constants below share that unit.
        gfx.PageUnit = GraphicsUnit.Display
        gfx.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        ' Example: 315-unit paper with 12-unit side margins gives margin bounds 291 wide, so
        ' contentWidth is 286, starting at x = -15 from the margin. Math.Max keeps the width at
        ' least 1.
        Dim contentWidth As Single = Math.Max(1, e.MarginBounds.Width + ReceiptWidthAdjustment)
        Dim contentX As Single = ReceiptXOffset
        Dim y As Single = 0

        Using brand As New Font("Arial", 13, FontStyle.Bold),
              normal As New Font("Arial", 9, FontStyle.Bold),
              small As New Font("Arial", 8.5F),
              smallNote As New Font("Arial", 7.5F),
              lineDash As New Pen(Color.Black, 1)

            ' A fixed brand text is printed when the order has no company name.
            Dim companyName = If(String.IsNullOrWhiteSpace(order.Company), "root Notifier", order.Company.Trim())
            y = DrawCentered(gfx, companyName, brand, contentX, y, contentWidth) + 4
            y = DrawCentered(gfx, $"ORDER #{Safe(order.Id)}", normal, contentX, y, contentWidth) + 10

            gfx.DrawLine(lineDash, contentX, y, contentX + contentWidth, y)
            y += 8

            y = DrawField(gfx, "Date", order.CreatedAt, normal, small, contentX, y, contentWidth)
            y = DrawField(gfx, "Customer", order.Customer, normal, small, contentX, y, contentWidth)
            y = DrawField(gfx, "Address", order.Address, normal, small, contentX, y, contentWidth)
            y = DrawField(gfx, "Phone", order.Phone, normal, small, contentX, y, contentWidth)

            If Not String.IsNullOrWhiteSpace(order.Note) Then
                y = DrawField(gfx, "Note", order.Note, normal, small, contentX, y, contentWidth)
            End If

            y += 4
            gfx.DrawLine(lineDash, contentX, y, contentX + contentWidth, y)
            y += 7

            ' Every item row uses this column layout: quantity at the left edge, name starting 42
            ' units in, and price right-aligned by measuring its width.
            gfx.DrawString("Qty", normal, Brushes.Black, contentX, y)
            gfx.DrawString("Item", normal, Brushes.Black, contentX + 42, y)

            Dim priceHeader = "Price"
            Dim headerPriceWidth = gfx.MeasureString(priceHeader, normal).Width
            gfx.DrawString(priceHeader, normal, Brushes.Black, contentX + contentWidth - headerPriceWidth, y)
            y += normal.GetHeight(gfx) + 5

            For Each item As OrderItemNotification In order.Items
                ' A blank quantity prints as 1 and a blank price prints as a dash.
                Dim qty = If(String.IsNullOrWhiteSpace(item.Quantity), "1", item.Quantity)
                Dim price = If(String.IsNullOrWhiteSpace(item.Price), "-", item.Price)

                gfx.DrawString(qty, small, Brushes.Black, contentX, y)
                Dim priceWidth = gfx.MeasureString(price, small).Width
                gfx.DrawString(price, small, Brushes.Black, contentX + contentWidth - priceWidth, y)

                Dim itemFont = small
                ' The name column fills the space between the 42-unit quantity column and the
                ' price plus a 14-unit gap, with a minimum of 80. For example, contentWidth 286
                ' and price width 40 give 286 - 42 - 40 - 14 = 190.
                Dim itemWidth = System.Math.Max(80.0F, contentWidth - 42 - priceWidth - 14)
                ' Measuring with the column width wraps long names. The row then advances by the
                ' taller of one font line and the wrapped height.
                Dim itemHeight = gfx.MeasureString(Safe(item.Name), itemFont, CInt(itemWidth)).Height

                gfx.DrawString(Safe(item.Name), itemFont, Brushes.Black, New RectangleF(contentX + 42, y, itemWidth, itemHeight))
                y += System.Math.Max(itemFont.GetHeight(gfx), itemHeight)

                ' Item notes wrap across the whole width after the quantity column, in the smaller
                ' note font.
                If Not String.IsNullOrWhiteSpace(item.Note) Then
                    Dim noteText = "  Note: " & item.Note
                    Dim noteHeight = gfx.MeasureString(noteText, smallNote, CInt(contentWidth - 42)).Height
                    gfx.DrawString(noteText, smallNote, Brushes.Black, New RectangleF(contentX + 42, y, contentWidth - 42, noteHeight))
                    y += noteHeight
                End If

                y += 5
            Next

            gfx.DrawLine(lineDash, contentX, y, contentX + contentWidth, y)
            y += 8

            Dim totalText = "TOTAL: " & Safe(order.Total)
            Dim totalWidth = gfx.MeasureString(totalText, brand).Width
            gfx.DrawString(totalText, brand, Brushes.Black, contentX + contentWidth - totalWidth, y)
            y += brand.GetHeight(gfx) + 15

            ' The QR code goes last and is centred under the total. It encodes the review page
            ' chosen by CompanyPageUrl.
            DrawBrirorioQrCode(gfx, contentX, y, contentWidth, CompanyPageUrl(order))
        End Using

        e.HasMorePages = False
    End Sub

    Private Shared Function DrawField(gfx As Graphics,
                                      label As String,
                                      value As String,
                                      labelFont As Font,
                                      valueFont As Font,
                                      x As Single,
                                      y As Single,
                                      width As Single) As Single
        ' A blank value draws nothing and leaves y unchanged, so empty customer fields drop out of
        ' the receipt.
        If String.IsNullOrWhiteSpace(value) Then
            Return y
        End If

        Dim labelText = label & ": "
        Dim labelWidth = gfx.MeasureString(labelText, labelFont).Width
        gfx.DrawString(labelText, labelFont, Brushes.Black, x, y)

        ' The value wraps in the space right of the label, which is at least 50 units wide. The
        ' next field starts below the taller of the label line and the wrapped value, plus 3.
        Dim valueWidth = System.Math.Max(50.0F, width - labelWidth)
        Dim valueHeight = gfx.MeasureString(value, valueFont, CInt(valueWidth)).Height
        gfx.DrawString(value, valueFont, Brushes.Black, New RectangleF(x + labelWidth, y, valueWidth, valueHeight))

        Return y + System.Math.Max(labelFont.GetHeight(gfx), valueHeight) + 3
    End Function

    Private Shared Function DrawCentered(gfx As Graphics,
                                         text As String,
                                         textFont As Font,
                                         x As Single,
                                         y As Single,
                                         width As Single) As Single
        Dim measured = gfx.MeasureString(text, textFont)
        ' Centring halves the leftover width. Text wider than the area gets a negative offset and
        ' extends equally past both sides.
        Dim drawX = x + ((width - measured.Width) / 2.0F)
        gfx.DrawString(text, textFont, Brushes.Black, drawX, y)
        Return y + measured.Height
    End Function

    ''' <summary>
    ''' The review link is chosen in this order: a positive company id, then the escaped database
    ''' and company names as query values, then the site's base address.
    ''' </summary>
    Private Shared Function CompanyPageUrl(order As OrderNotification) As String
        If order.CompanyId > 0 Then
            Return $"https://reviews.example/company_review.php?id={order.CompanyId}"
        End If

        If Not String.IsNullOrWhiteSpace(order.CompanyDatabase) Then
            Dim database = Uri.EscapeDataString(order.CompanyDatabase.Trim())
            ' If() turns a null company name into an empty name value.
            Dim companyName = Uri.EscapeDataString((If(order.Company, "").Trim()))
            Return $"https://reviews.example/company_review.php?db={database}&name={companyName}"
        End If

        Return "https://reviews.example"
    End Function

    Private Shared Sub DrawBrirorioQrCode(gfx As Graphics,
                                      x As Single,
                                      y As Single,
                                      width As Single,
                                      targetUrl As String)
        Using generator = New QRCodeGenerator()
            Using qrCodeData = generator.CreateQrCode(targetUrl, QRCodeGenerator.ECCLevel.Q)
                Dim modules = qrCodeData.ModuleMatrix
                If modules Is Nothing OrElse modules.Count = 0 Then
                    Return
                End If

                Dim moduleCount = modules.Count
                ' The code is always drawn as a 115-unit square, 1.15 inches. Each cell is that
                ' size divided by the module count; for example, 25 modules give 4.6 units per
                ' cell.
                Dim cell As Single = 115.0F / moduleCount
                Dim qrX As Single = x + ((width - 115) / 2.0F)

                ' A white background is painted first so that dark modules stand out on the page.
                gfx.FillRectangle(Brushes.White, qrX, y, 115, 115)
                Dim previousSmoothing = gfx.SmoothingMode
                ' Turning smoothing off keeps module edges sharp. The Finally block restores the
                ' previous mode.
                gfx.SmoothingMode = SmoothingMode.None

                Try
                    For row = 0 To moduleCount - 1
                        For column = 0 To moduleCount - 1
                            If modules(row)(column) Then
                                Dim drawX As Single = qrX + (column * cell)
                                Dim drawY As Single = y + (row * cell)
                                ' Each cell's size is rounded up to a whole unit, so neighbouring
                                ' dark modules slightly overlap instead of leaving hairline gaps
                                ' at fractional positions.
                                gfx.FillRectangle(Brushes.Black, drawX, drawY, CSng(Math.Ceiling(cell)), CSng(Math.Ceiling(cell)))
                            End If
                        Next
                    Next
                Finally
                    gfx.SmoothingMode = previousSmoothing
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Trims the text and substitutes a dash for null or blank values, so no labelled line prints
    ''' empty.
    ''' </summary>
    Private Shared Function Safe(value As String) As String
        If Not String.IsNullOrWhiteSpace(value) Then
            Return value.Trim()
        End If

        Return "-"
    End Function
End Class
