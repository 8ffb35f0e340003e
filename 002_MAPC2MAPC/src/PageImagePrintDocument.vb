' Plain stand-in for the print device: there is no printer here, so where PrintDocument.Print
' fails the print job of Form21 runs onto page images instead (see below).
Imports System.Drawing.Printing

''' <summary>
''' Stand-in print device. With a printer installed PrintOut is the ordinary PrintDocument.Print.
''' With none (PrintDocument.Print then fails), the job runs the same way onto page images: an A4
''' portrait page with half-inch margins at the print resolution per page, drawn in hundredths of
''' an inch like a printer page and saved as pageN.png in outpath.
''' </summary>
Friend Class PageImagePrintDocument
    Inherits PrintDocument
    Public outpath As String = ""
    Public pagefiles As New List(Of String)
    ' A4 portrait and the margin, in hundredths of an inch.
    Const paperw As Integer = 827, paperh As Integer = 1169, margin As Integer = 50

    ''' <summary>
    ''' The printable area of a page in hundredths of an inch.
    ''' </summary>
    Function printable_area() As Rectangle
        Dim b As Rectangle
        Dim m As Margins
        If PrinterSettings.IsValid Then
            b = DefaultPageSettings.Bounds
            m = DefaultPageSettings.Margins
            Return New Rectangle(b.Left + m.Left, b.Top + m.Top, b.Width - m.Left - m.Right, b.Height - m.Top - m.Bottom)
        End If
        Return New Rectangle(margin, margin, paperw - 2 * margin, paperh - 2 * margin)
    End Function

    Sub PrintOut(dpi As Integer)
        Dim pe As New PrintEventArgs
        Dim ppe As PrintPageEventArgs
        Dim bmp As Bitmap
        Dim g As Graphics
        Dim n As Integer
        Dim f As String

        If PrinterSettings.IsValid Then
            Print()
            Exit Sub
        End If
        OnBeginPrint(pe)
        If pe.Cancel Then Exit Sub
        n = 0
        Do
            n = n + 1
            bmp = New Bitmap(CInt(paperw * dpi / 100), CInt(paperh * dpi / 100))
            bmp.SetResolution(dpi, dpi)
            g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            ' Hundredths of an inch scaled to pixels at dpi.
            g.PageUnit = GraphicsUnit.Pixel
            g.ScaleTransform(dpi / 100.0F, dpi / 100.0F)
            ppe = New PrintPageEventArgs(g, New Rectangle(margin, margin, paperw - 2 * margin, paperh - 2 * margin),
                                         New Rectangle(0, 0, paperw, paperh), DefaultPageSettings)
            OnPrintPage(ppe)
            g.Dispose()
            f = IO.Path.Combine(outpath, "page" & n & ".png")
            bmp.Save(f, System.Drawing.Imaging.ImageFormat.Png)
            bmp.Dispose()
            pagefiles.Add(f)
        Loop While ppe.HasMorePages And Not ppe.Cancel
        OnEndPrint(pe)
    End Sub
End Class
