' Draws the same header on every page of a register PDF as an iTextSharp page event: a logo and
' branch details at the top right, then the title and page number, then a grey rule.
' EnsureLogoLoaded runs from both OnOpenDocument and OnEndPage but decodes and crops the logo only
' once, and that image object is reused on every page. Changes to the title and branch text show
' on the following pages, but a new LogoBytes is ignored once a logo has loaded. The header fills
' about the top 101 points, so the document's top margin must clear that.
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Public Class StockRegisterPageEventHelper
    Inherits PdfPageEventHelper

    ''' <summary>
    ''' Number shown on the writer's first page; later pages count up from it.
    ''' </summary>
    Public Property StartPageNo As Integer = 1
    Public Property RegisterTitle As String = "Stock Register"
    Public Property BranchName As String = ""
    Public Property BranchAddress1 As String = ""
    Public Property BranchAddress2 As String = ""
    Public Property BranchGstin As String = ""
    Public Property LogoBytes As Byte() = Nothing

    Private bfBold As BaseFont
    Private bfReg As BaseFont
    Private logoImg As iTextSharp.text.Image = Nothing

    Public Sub New()
        ' Standard fonts with CP1252 encoding, not embedded, so only characters in that code page
        ' render.
        bfBold = BaseFont.CreateFont(BaseFont.HELVETICA_BOLD, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
        bfReg = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
    End Sub

    Public Overrides Sub OnOpenDocument(ByVal writer As PdfWriter, ByVal document As Document)
        MyBase.OnOpenDocument(writer, document)
        EnsureLogoLoaded()
    End Sub

    ''' <summary>Trims transparent padding from logo so content fills the cell.</summary>
    Private Function AutoCropImage(ByVal rawBytes As Byte()) As Byte()
        If rawBytes Is Nothing OrElse rawBytes.Length = 0 Then Return rawBytes
        Try
            Using ms As New System.IO.MemoryStream(rawBytes)
                Using bmp As New System.Drawing.Bitmap(ms)
                    Dim minX As Integer = bmp.Width, minY As Integer = bmp.Height
                    Dim maxX As Integer = 0, maxY As Integer = 0
                    For y As Integer = 0 To bmp.Height - 1
                        For x As Integer = 0 To bmp.Width - 1
                            ' Pixels with alpha above 15 count as content, so a faint fringe is
                            ' trimmed along with fully clear padding. An image without alpha reads
                            ' as opaque everywhere and is returned unchanged by the full-bounds
                            ' check.
                            If bmp.GetPixel(x, y).A > 15 Then
                                If x < minX Then minX = x
                                If x > maxX Then maxX = x
                                If y < minY Then minY = y
                                If y > maxY Then maxY = y
                            End If
                        Next
                    Next
                    ' No pixel passed the test, so minX is still the width and maxX is still zero.
                    ' An all-transparent image is kept as given.
                    If maxX < minX OrElse maxY < minY Then Return rawBytes
                    If minX = 0 AndAlso minY = 0 AndAlso maxX = bmp.Width - 1 AndAlso maxY = bmp.Height - 1 Then Return rawBytes
                    ' Example: a 100 by 40 logo whose content spans x 10 to 89 and y 5 to 34 is
                    ' cropped to 80 by 30 starting at (10, 5) and saved as PNG.
                    Dim w As Integer = maxX - minX + 1, h As Integer = maxY - minY + 1
                    Dim rect As New System.Drawing.Rectangle(minX, minY, w, h)
                    Using cropped As System.Drawing.Bitmap = bmp.Clone(rect, bmp.PixelFormat)
                        Using outMs As New System.IO.MemoryStream()
                            cropped.Save(outMs, System.Drawing.Imaging.ImageFormat.Png)
                            Return outMs.ToArray()
                        End Using
                    End Using
                End Using
            End Using
        Catch
            ' Bytes that cannot be decoded as a bitmap are passed through, leaving GetInstance to
            ' accept or reject them.
            Return rawBytes
        End Try
    End Function

    Private Sub EnsureLogoLoaded()
        If logoImg IsNot Nothing Then Return

        If LogoBytes IsNot Nothing AndAlso LogoBytes.Length > 0 Then
            Try
                Dim cropped As Byte() = AutoCropImage(LogoBytes)
                logoImg = iTextSharp.text.Image.GetInstance(cropped)
            Catch ex As Exception
                logoImg = Nothing
            End Try
        End If

        ' The Resources file is used only when LogoBytes is empty or failed to load. A failure
        ' here just leaves the header without a logo.
        If logoImg Is Nothing Then
            Dim logoPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "space_logo.png")
            If Not System.IO.File.Exists(logoPath) Then
                logoPath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "space_logo.png")
            End If
            If System.IO.File.Exists(logoPath) Then
                Try
                    Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(logoPath)
                    Dim cropped As Byte() = AutoCropImage(fileBytes)
                    logoImg = iTextSharp.text.Image.GetInstance(cropped)
                Catch
                End Try
            End If
        End If
    End Sub

    Public Overrides Sub OnEndPage(ByVal writer As PdfWriter, ByVal document As Document)
        Dim cb As PdfContentByte = writer.DirectContent
        ' Example: StartPageNo 5 on the writer's page 3 prints "Page No : 7".
        Dim actualNo As Integer = (StartPageNo - 1) + writer.PageNumber
        Dim pageRightX As Single = document.PageSize.Width - 15
        Dim topY As Single = document.PageSize.Height

        ' --- Top-right: logo first (right-aligned), then company block directly below in same right column ---
        EnsureLogoLoaded()
        If logoImg IsNot Nothing Then
            Try
                ' Status-bar layout: very flat, crop-first logo.
                logoImg.ScaleToFit(85, 28)
                ' ScaleToFit keeps the aspect ratio within 85 by 28 points. The logo's right edge
                ' is at the 15-point margin and its top is 15 points down, so its bottom is at
                ' most 43 points down.
                Dim logoX As Single = pageRightX - logoImg.ScaledWidth
                Dim logoY As Single = topY - 15 - logoImg.ScaledHeight
                logoImg.SetAbsolutePosition(logoX, logoY)
                cb.AddImage(logoImg)
            Catch
            End Try
        End If

        cb.BeginText()
        ' The branch block starts 48 points down, just under the tallest possible logo. y moves
        ' only when a line is printed, so blank fields leave no gaps.
        Dim y As Single = topY - 48

        If Not String.IsNullOrWhiteSpace(BranchName) Then
            cb.SetFontAndSize(bfBold, 9.5)
            cb.ShowTextAligned(PdfContentByte.ALIGN_RIGHT, BranchName, pageRightX, y, 0)
            y -= 10.5
        End If
        If Not String.IsNullOrWhiteSpace(BranchAddress1) Then
            cb.SetFontAndSize(bfReg, 7)
            cb.ShowTextAligned(PdfContentByte.ALIGN_RIGHT, BranchAddress1, pageRightX, y, 0)
            y -= 9.5
        End If
        If Not String.IsNullOrWhiteSpace(BranchAddress2) Then
            cb.SetFontAndSize(bfReg, 7)
            cb.ShowTextAligned(PdfContentByte.ALIGN_RIGHT, BranchAddress2, pageRightX, y, 0)
            y -= 9.5
        End If
        If Not String.IsNullOrWhiteSpace(BranchGstin) Then
            cb.SetFontAndSize(bfBold, 7)
            cb.ShowTextAligned(PdfContentByte.ALIGN_RIGHT, BranchGstin, pageRightX, y, 0)
            y -= 10
        End If

        ' --- 2. Title and page no ---
        Dim titleY As Single = topY - 95
        ' Title and page number share one baseline 95 points down. With all four branch lines
        ' printed, the last one sits 77.5 points down, above it.
        cb.SetFontAndSize(bfBold, 10.5)
        cb.ShowTextAligned(PdfContentByte.ALIGN_LEFT, RegisterTitle, 15, titleY, 0)

        cb.SetFontAndSize(bfReg, 8)
        Dim pageStr As String = "Page No : " & actualNo
        cb.ShowTextAligned(PdfContentByte.ALIGN_RIGHT, pageStr, pageRightX, titleY, 0)

        cb.EndText()

        ' --- 3. Line separator ---
        cb.SetLineWidth(0.5)
        ' The rule is drawn after EndText because path operators are not allowed inside a PDF text
        ' object.
        cb.SetColorStroke(BaseColor.GRAY)
        cb.MoveTo(15, topY - 101)
        cb.LineTo(document.PageSize.Width - 15, topY - 101)
        cb.Stroke()
    End Sub

End Class
