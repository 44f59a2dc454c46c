Option Explicit On

Imports System.IO

''' <summary>Printing through the CUPS-PDF stand-in, and the trace images.</summary>
<Collection("UI")>
Public Class PrintTests

    ''' <summary>
    ''' Folder under HOME where the printed PDFs are written.
    ''' </summary>
    Private Shared ReadOnly PdfFolder As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")

    Private Shared Sub PressOK(ByVal dialog As Form)
        ' Presses the button set as the dialog's AcceptButton.
        CType(dialog.AcceptButton, Button).PerformClick()
    End Sub

    ''' <summary>The PDF that the next print job writes: its page size and first page as a picture.</summary>
    Private Shared Function NextPdf(ByVal print As Action, ByRef page As Bitmap) As String
        ' The folder's files are listed before printing, so the new PDF is found as the
        ' difference.
        Dim before As String() = If(Directory.Exists(PdfFolder), Directory.GetFiles(PdfFolder), {})
        print()
        Dim pdf As String = Nothing
        ' Polls up to 100 times, pumping messages between checks, until a new PDF exists and is no
        ' longer empty.
        For i As Integer = 1 To 100
            Host.Pump(100)
            pdf = If(Directory.Exists(PdfFolder), Directory.GetFiles(PdfFolder, "*.pdf").Except(before).FirstOrDefault, Nothing)
            If pdf IsNot Nothing AndAlso New FileInfo(pdf).Length > 0 Then Exit For
        Next
        Assert.NotNull(pdf)
        Host.Pump(1000)
        Dim png As String = Path.GetTempFileName
        ' -singlefile renders only the first page, at 30 dpi, and pdftoppm appends ".png" to the
        ' name given.
        Process.Start("pdftoppm", "-png -r 30 -singlefile """ & pdf & """ " & png).WaitForExit()
        page = New Bitmap(png & ".png")
        Dim info As Process = Process.Start(New ProcessStartInfo("pdfinfo", """" & pdf & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Only the "Page size:" line of pdfinfo's output is returned; A4 portrait reads 595 by 841
        ' or 842 points.
        Return info.StandardOutput.ReadToEnd.Split(ControlChars.Lf).First(Function(l) l.StartsWith("Page size:"))
    End Function

    ''' <summary>
    ''' Counts every pixel within 20 of the colour over the whole bitmap.
    ''' </summary>
    Private Shared Function Count(ByVal b As Bitmap, ByVal colour As Color) As Integer
        Dim n As Integer
        For x As Integer = 0 To b.Width - 1
            For y As Integer = 0 To b.Height - 1
                If Host.Near(b.GetPixel(x, y), colour, 20) Then n += 1
            Next
        Next
        Return n
    End Function

    <Fact>
    Public Sub PrintPreviewAndPageSetupPrintTheBoardOnWhiteAndLeaveTheScreenAsItWas()
        Using h As New Host
            ' Three screen pixels are saved so the check after printing can show the screen was
            ' left as it was.
            Dim screen As Color() = {h.PixelAt(h.Pt(34, 44)), h.PixelAt(h.Pt(-3, -2)), h.PixelAt(h.Pt(45, 30))}
            Dim page As Bitmap = Nothing
            Dim size As String = NextPdf(Sub()
                                             ' The print dialog is answered before PrintImage
                                             ' opens it, since the call does not return until the
                                             ' dialog is closed.
                                             Host.AnswerDialog("DialogForm", AddressOf PressOK)
                                             Assert.True(h.Preview.PrintImage())
                                         End Sub, page)
            Assert.Matches("595 x 84[12]", size)
            Assert.True(Count(page, Color.FromArgb(0, 100, 50)) > 1000, "the board")
            Assert.True(Count(page, Color.White) > 1000, "white paper")
            ' Screen-background pixels must number under a tenth of the board's, so the page is
            ' not a copy of the screen.
            Assert.True(Count(page, Color.FromArgb(24, 28, 36)) < Count(page, Color.FromArgb(0, 100, 50)) / 10, "no screen background")
            Assert.Equal(screen, {h.PixelAt(h.Pt(34, 44)), h.PixelAt(h.Pt(-3, -2)), h.PixelAt(h.Pt(45, 30))})

            Dim preview As Bitmap = Nothing
            Host.AnswerDialog("PrintPreviewDialog", Sub(f)
                                                        ' The preview is given time to render before its
                                                        ' client area is copied from the screen.
                                                        Host.Pump(3000)
                                                        preview = New Bitmap(f.ClientSize.Width, f.ClientSize.Height)
                                                        Using g As Graphics = Graphics.FromImage(preview)
                                                            g.CopyFromScreen(f.PointToScreen(Point.Empty), Point.Empty, f.ClientSize)
                                                        End Using
                                                    End Sub)
            Assert.True(h.Preview.ShowPrintPreview())
            Assert.True(Count(preview, Color.FromArgb(0, 100, 50)) > 100, "the board in the preview")

            Host.AnswerDialog("DialogForm", Sub(f)
                                                ' The Landscape option is found by its caption,
                                                ' including the "&" mnemonic.
                                                f.Controls.OfType(Of GroupBox).SelectMany(Function(g) g.Controls.OfType(Of RadioButton)).First(Function(r) r.Text = "L&andscape").Checked = True
                                                PressOK(f)
                                            End Sub)
            Assert.True(h.Preview.ShowPageSetup())
            size = NextPdf(Sub()
                               Host.AnswerDialog("DialogForm", AddressOf PressOK)
                               h.Preview.PrintImage()
                           End Sub, page)
            ' Landscape swaps the two page dimensions.
            Assert.Matches("84[12] x 59[45]", size)
            Assert.True(Count(page, Color.FromArgb(0, 100, 50)) > 1000, "the board, landscape")
        End Using
    End Sub

    <Fact>
    Public Sub TraceImagesAreWrittenOnTheBoardColourForTheSideShownAndNeverRewritten()
        ' A fresh random folder holds the images; it is deleted at the end.
        Dim folder As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Directory.CreateDirectory(folder)
        Dim top As String = Path.Combine(folder, "top.bmp")
        Dim bottom As String = Path.Combine(folder, "bottom.bmp")
        Using h As New Host
            h.Preview.topTracesBMP = top
            h.Preview.ShowPreview(h.Form.Revisions, 1)
            ' Only the top side is shown, so no bottom image is written yet.
            Assert.False(File.Exists(bottom))
            Using image As New Bitmap(top)
                ' Image pixels are addressed with the view's Pt mapping, so the image shares the
                ' view's layout.
                Assert.True(Host.Near(image.GetPixel(2, 2), Color.FromArgb(0, 100, 50), 2), "board colour where no trace is")
                Dim trace As Point = h.Pt(45.5, 42)
                Assert.False(Host.Near(image.GetPixel(trace.X, trace.Y), Color.FromArgb(0, 100, 50), 2), "the top trace")
            End Using
            ' Kept to prove the top image is not written again when the view turns back.
            Dim written As Date = File.GetLastWriteTimeUtc(top)
            h.Preview.bottomTracesBMP = bottom
            h.Preview.ShowFront(False)
            Assert.True(File.Exists(bottom))
            Using image As New Bitmap(bottom)
                Dim trace As Point = h.Pt(59, 25, False)
                Assert.False(Host.Near(image.GetPixel(trace.X, trace.Y), Color.FromArgb(0, 100, 50), 2), "the bottom trace")
            End Using
            h.Preview.ShowFront(True)
            ' Turning back to the top leaves the existing top image untouched.
            Assert.Equal(written, File.GetLastWriteTimeUtc(top))
        End Using
        Directory.Delete(folder, True)
    End Sub
End Class
