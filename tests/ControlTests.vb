Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web.UI
Imports Xunit

Public Class ControlTests
    ''' <summary>
    ''' Each call makes a fresh, randomly named directory under the system temp path, so one test's
    ''' images never reach another; nothing here removes these directories.
    ''' </summary>
    Private Shared Function TempDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Renders the control into a string so the emitted HTML can be compared character for
    ''' character.
    ''' </summary>
    Private Shared Function RenderTag(ByVal bar As Rbarcode1DWeb) As String
        Dim text As New StringWriter()
        bar.RenderControl(New HtmlTextWriter(text))
        Return text.ToString()
    End Function

    <Fact>
    Public Sub RenderSavesGifAndWritesImgTagUnderTheSameName()
        Dim bar As New Rbarcode1DWeb()
        bar.LocalImageDirectory = TempDir()
        bar.ImageHTMLPrefix = "images/"
        Dim tag As String = RenderTag(bar)
        ' The SRC is ImageHTMLPrefix joined directly to ImageFile, and a file of that name must
        ' exist in LocalImageDirectory.
        Assert.Equal("<img SRC=images/" & bar.ImageFile & " ALT=Barcode BORDER=0>", tag)
        Using img As Image = Image.FromFile(Path.Combine(bar.LocalImageDirectory, bar.ImageFile))
            Assert.Equal(ImageFormat.Gif, img.RawFormat)
        End Using
        ' A second render of the unchanged control must give the identical tag, so ImageFile stays
        ' the same between renders.
        Assert.Equal(tag, RenderTag(bar))
    End Sub

    <Fact>
    Public Sub RenderDeletesOnlyImagesOlderThanImageRetainTime()
        Dim bar As New Rbarcode1DWeb()
        bar.LocalImageDirectory = TempDir()
        ' The ages straddle this value of 5: the file 6 minutes old must be deleted and the one 4
        ' minutes old kept, which reads ImageRetainTime as minutes.
        bar.ImageRetainTime = 5
        Dim older As String = Path.Combine(bar.LocalImageDirectory, "seltania1.gif")
        Dim newer As String = Path.Combine(bar.LocalImageDirectory, "seltania2.gif")
        File.WriteAllText(older, "")
        File.WriteAllText(newer, "")
        File.SetLastWriteTime(older, DateTime.Now.AddMinutes(-6))
        File.SetLastWriteTime(newer, DateTime.Now.AddMinutes(-4))
        ' The cleanup happens as a side effect of rendering, so the returned tag is ignored.
        RenderTag(bar)
        Assert.False(File.Exists(older))
        Assert.True(File.Exists(newer))
    End Sub

    <Fact>
    Public Sub SaveToFileWritesEachFormatAndReportsErrors()
        Dim bar As New Rbarcode1DWeb()
        Dim dir As String = TempDir()
        For Each format As ImageFormat In {ImageFormat.Jpeg, ImageFormat.Gif, ImageFormat.Png}
            Dim file As String = Path.Combine(dir, format.ToString())
            ' saveToFile returns 0 on success and takes the upper-cased format name, such as
            ' "JPEG"; the file has no extension, so RawFormat checks the encoding actually
            ' written.
            Assert.Equal(0, bar.saveToFile(file, format.ToString().ToUpper()))
            Using img As Image = Image.FromFile(file)
                Assert.Equal(format, img.RawFormat)
            End Using
        Next
        ' An unknown name such as "BMP" still returns 0 but writes nothing, while a directory that
        ' does not exist gives a nonzero code.
        Assert.Equal(0, bar.saveToFile(Path.Combine(dir, "x.bmp"), "BMP"))
        Assert.False(File.Exists(Path.Combine(dir, "x.bmp")))
        Assert.NotEqual(0, bar.saveToFile(Path.Combine(dir, "missing", "x.gif"), "GIF"))
    End Sub

    <Fact>
    Public Sub PaintBarcodeDrawsOnTheCallersGraphics()
        Dim bar As Rbarcode1DWeb = NewBar(Rbarcode1DWeb.tbarType.BAR39, "PAINT")
        Using bmp As New Bitmap(300, 150), g As Graphics = Graphics.FromImage(bmp)
            ' paintBarcode draws on the Graphics it is given rather than on a file;
            ' AssumeCode39CheckDigit makes the reader verify the drawn check character and leave
            ' it out of the text.
            bar.paintBarcode(g)
            Dim reader As New ZXing.BarcodeReader()
            reader.Options.AssumeCode39CheckDigit = True
            Assert.Equal("PAINT", reader.Decode(bmp).Text)
        End Using
    End Sub

    <Fact>
    Public Sub BarHeightAndTextSetWhatIsDrawnBelowTheCode()
        Dim bar As Rbarcode1DWeb = NewBar(Rbarcode1DWeb.tbarType.BAR39, "123456789012")
        ' Height derived from Hsize: 194 pixels wide × 0.45 gives 87-pixel bars from the top margin.
        Dim bmp As Bitmap = Picture(bar)
        ' 87 rows of bars ending on row 96 means they start on row 10, so the top margin is 10
        ' pixels and row 97 is already clear.
        Assert.True(Dark(bmp, 10, 96))
        Assert.False(Dark(bmp, 10, 97))
        bar.BarHeight = 40
        bmp = Picture(bar)
        ' With BarHeight 40 the bars cover rows 10 to 49, so row 50 is the first clear row.
        Assert.True(Dark(bmp, 10, 49))
        Assert.False(Dark(bmp, 10, 50))
        ' Row 60 is below the bars, so a dark pixel there within x 0 to 199 comes from the text
        ' under the code.
        Assert.Contains(Enumerable.Range(0, 200).Select(Function(x) Dark(bmp, x, 60)), Function(d) d)
        bar.BarDrawText = False
        bmp = Picture(bar)
        ' With BarDrawText off, every pixel from row 50 down must be light, so the text was the
        ' only thing drawn below the bars.
        For y As Integer = 50 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                Assert.False(Dark(bmp, x, y))
            Next
        Next
    End Sub
End Class
