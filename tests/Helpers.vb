Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Web.UI.WebControls
Imports Xunit
Imports ZXing
Imports ZXing.Common

' libgdiplus under Mono hangs when tests draw on several threads at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test classes share these helpers: they build controls, turn them into bitmaps through
''' saveToFile, decode them with ZXing and measure runs of pixels.
''' </summary>
Module Helpers
    Function NewBar(ByVal type As Rbarcode1DWeb.tbarType, ByVal code As String) As Rbarcode1DWeb
        Dim bar As New Rbarcode1DWeb()
        bar.BarType = type
        bar.Code = code
        bar.Width = New Unit(1400)
        Return bar
    End Function

    ' Saves the barcode as a caller does and loads the file back.
    Function Picture(ByVal bar As Rbarcode1DWeb) As Bitmap
        ' GetTempFileName creates an empty file with a unique name, which saveToFile must
        ' overwrite and report 0 for.
        Dim file As String = Path.GetTempFileName()
        Assert.Equal(0, bar.saveToFile(file, "PNG"))
        ' The bytes are copied into a MemoryStream before the Bitmap is built, so the file is not
        ' held open and can be deleted on the next line.
        Dim bmp As New Bitmap(New MemoryStream(IO.File.ReadAllBytes(file)))
        IO.File.Delete(file)
        Return bmp
    End Function

    Function Read(ByVal bar As Rbarcode1DWeb, ByVal format As BarcodeFormat, Optional ByVal configure As Action(Of DecodingOptions) = Nothing) As Result
        Dim reader As New BarcodeReader()
        ' Limiting the reader to the one expected format stops ZXing from reporting another
        ' symbology, and configure runs last so a test can add or override options.
        reader.Options.PossibleFormats = New List(Of BarcodeFormat) From {format}
        reader.Options.TryHarder = True
        If configure IsNot Nothing Then configure(reader.Options)
        Dim result As Result = reader.Decode(Picture(bar))
        ' A failed decode gives Nothing, which fails the test here rather than as a null reference
        ' later.
        Assert.NotNull(result)
        Return result
    End Function

    Function Dark(ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim c As Color = bmp.GetPixel(x, y)
        ' A pixel counts as dark only when all three channels are below 128, so grey antialiased
        ' edges of 128 or more count as light.
        Return c.R < 128 And c.G < 128 And c.B < 128
    End Function

    ' Bar and space widths in pixels along row y, from the first dark pixel to the last.
    Function Widths(ByVal bmp As Bitmap, ByVal y As Integer) As String
        Dim first As Integer = 0
        Dim last As Integer = bmp.Width - 1
        ' The row must contain a dark pixel, or these scans walk off the bitmap and GetPixel
        ' throws.
        Do Until Dark(bmp, first, y) : first += 1 : Loop
        Do Until Dark(bmp, last, y) : last -= 1 : Loop
        Dim result As String = ""
        Dim run As Integer = 1
        ' Running x to last + 1 lets the final pass append the last run; runs alternate starting
        ' with a bar, so dark, dark, light, dark gives "211".
        For x As Integer = first + 1 To last + 1
            If x <= last AndAlso Dark(bmp, x, y) = Dark(bmp, x - 1, y) Then
                run += 1
            Else
                result &= run
                run = 1
            End If
        Next
        Return result
    End Function
End Module
