Imports Xunit
Imports ZXing
Imports T = SELTANIA.RBarcode.Rbarcode1DWeb.tbarType

''' <summary>
''' Each symbology is drawn through NewBar and Picture, then either decoded by ZXing or measured in
''' pixel runs against the published tables.
''' </summary>
Public Class SymbologyTests
    <Theory>
    <InlineData(T.BAR39, "CODE39", BarcodeFormat.CODE_39, "CODE39W")>
    <InlineData(T.INTERLEAVED25, "1234567", BarcodeFormat.ITF, "12345670")>
    <InlineData(T.MSI, "1234", BarcodeFormat.MSI, "12344")>
    <InlineData(T.EAN13, "590123412345", BarcodeFormat.EAN_13, "5901234123457")>
    <InlineData(T.EAN8, "9638507", BarcodeFormat.EAN_8, "96385074")>
    <InlineData(T.UPCA, "03600029145", BarcodeFormat.UPC_A, "036000291452")>
    <InlineData(T.CODE93, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%", BarcodeFormat.CODE_93, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%")>
    <InlineData(T.CODE93EXT, "Code 93 ext!" & vbCr, BarcodeFormat.CODE_93, "Code 93 ext!" & vbCr)>
    Public Sub ReadsBack(ByVal type As T, ByVal code As String, ByVal format As BarcodeFormat, ByVal expected As String)
        ' The expected text carries any check the control appends: "CODE39" sums to 75 and 75 mod
        ' 43 is 32, "W"; "1234567" gains 0, making the even digit count ITF needs; MSI adds 4 to
        ' "1234"; the Code 93 checks are not part of the decoded text.
        Assert.Equal(expected, Read(NewBar(type, code), format).Text)
    End Sub

    <Fact>
    Public Sub Code39ExtendedReadsBackWithItsCheck()
        Dim result As Result = Read(NewBar(T.BAR39EXT, "Ext 39, ok?"), BarcodeFormat.CODE_39,
            Sub(o)
                o.UseCode39ExtendedMode = True
                ' Extended mode turns the full-ASCII pairs back into lowercase and punctuation,
                ' and the check is verified and removed, so the text equals the input.
                o.AssumeCode39CheckDigit = True
            End Sub)
        Assert.Equal("Ext 39, ok?", result.Text)
    End Sub

    <Fact>
    Public Sub CodabarDrawsItsStartStopAndCheck()
        Dim bar As Rbarcode1DWeb = NewBar(T.CODABAR, "40156")
        ' ReturnCodabarStartEnd keeps the start and stop in the decoded text, so the C and D set
        ' here appear around the data and its check.
        bar.BarCODABARStartChar = "C"
        bar.BarCODABARStopChar = "D"
        ' C=18, D=19, 4+0+1+5+6=16: 53 mod 16 = 5, so the check is 11, "$".
        Assert.Equal("C40156$D", Read(bar, BarcodeFormat.CODABAR, Sub(o) o.ReturnCodabarStartEnd = True).Text)
    End Sub

    <Fact>
    Public Sub UpcENumberSystemPicksTheParity()
        Dim bar As Rbarcode1DWeb = NewBar(T.UPCE, "04210000526")
        ' With system 0, 04210000526 compresses to 425261, and the check is 4 from (0+2+0+0+5+6) ×
        ' 3 + (4+1+0+0+2) = 46; the next code is built afresh and its leading 1 gives 49, check 1.
        bar.BarUPCESytem = Rbarcode1DWeb.tUPCESystem.cSystem0
        Assert.Equal("04252614", Read(bar, BarcodeFormat.UPC_E).Text)
        bar = NewBar(T.UPCE, "14210000526")
        Assert.Equal("14252611", Read(bar, BarcodeFormat.UPC_E).Text)
    End Sub

    <Theory>
    <InlineData(T.EAN13, "590123412345", "True", "False", "", "01")>
    <InlineData(T.EAN13, "590123412345", "False", "True", "", "01234")>
    <InlineData(T.EAN13, "590123412345", "True", "False", "34", "34")>
    <InlineData(T.EAN13, "590123412345", "False", "True", "52495", "52495")>
    <InlineData(T.UPCA, "03600029145", "True", "False", "", "36")>
    <InlineData(T.UPCA, "03600029145", "False", "True", "", "36000")>
    Public Sub AddOnsReadBack(ByVal type As T, ByVal code As String, ByVal sup2 As String, ByVal sup5 As String, ByVal supplement As String, ByVal expected As String)
        Dim bar As Rbarcode1DWeb = NewBar(type, code)
        bar.BarUPCEANSupplement2 = sup2
        bar.BarUPCEANSupplement5 = sup5
        bar.BarSupplement = supplement
        ' The add-on is read from ResultMetadata; sup2 and sup5 are passed as the strings "True"
        ' and "False", and with BarSupplement empty the expected add-on is taken from the code's
        ' own digits, "01" or "01234" for the EAN-13 and "36" or "36000" for the UPC-A.
        Dim result As Result = Read(bar, BarcodeFormat.All_1D, Sub(o) o.AllowedEANExtensions = {2, 5})
        Assert.Equal(expected, result.ResultMetadata(ResultMetadataType.UPC_EAN_EXTENSION))
    End Sub

    ' Widths by the published tables, narrow 1 pixel and wide 2 (Nsize), check off. Industrial
    ' follows each bar with a wide space; the last space of the stop is not seen.
    <Theory>
    <InlineData(T.IND25, "10", "222212" & "2212121222" & "1212222212" & "22122")>
    <InlineData(T.MAT25, "10", "211111" & "211121" & "112211" & "21111")>
    Public Sub TwoOfFiveBarWidths(ByVal type As T, ByVal code As String, ByVal expected As String)
        Dim bar As Rbarcode1DWeb = NewBar(type, code)
        ' With the check off only the data is drawn, so the expected string is start, one group
        ' per digit, then stop; in Matrix 2 of 5 the digit 1 is 211121 and 0 is 112211.
        bar.BarCheckCharacter = False
        Assert.Equal(expected, Widths(Picture(bar), 12))
    End Sub

    ' Code 11 by its published table, after a start of 1 1 2 2 1 and a narrow space; each character
    ' is followed by a narrow space. "123-45" has C = 5; "12345678901" has C = 4 and K = 10, "-".
    <Theory>
    <InlineData("123-45", "112211" & "211121" & "121121" & "221111" & "112111" & "112121" & "212111" & "212111" & "11221")>
    <InlineData("12345678901", "112121" & "112111" & "11221")>
    Public Sub Code11DrawsItsChecks(ByVal code As String, ByVal ending As String)
        ' Only the tail is compared: the last data characters, the checks and the stop 11221;
        ' "123-45" ends with C = 5 alone, while the eleven-digit code shows C = 4 and then K = 10,
        ' drawn as "-".
        Assert.EndsWith(ending, Widths(Picture(NewBar(T.CODE11, code)), 12))
    End Sub

    <Fact>
    Public Sub PostnetDrawsFrameDigitsAndCheck()
        Dim bmp As Drawing.Bitmap = Picture(NewBar(T.POSTNET, "12345"))
        ' Frame, 1 to 5, check 5 (sum 15), frame: a "1" is a tall bar, every bar 1 pixel, 3 apart.
        Dim tall As String = "1" & "00011" & "00101" & "00110" & "01001" & "01010" & "01010" & "1"
        ' Each bar's column is sampled at x = 10 + 3i: row 10 is dark only for tall bars, and row
        ' 29 must be dark for every bar.
        Dim top As String = ""
        Dim bottom As String = ""
        For i As Integer = 0 To tall.Length - 1
            top &= If(Dark(bmp, 10 + 3 * i, 10), "1", "0")
            bottom &= If(Dark(bmp, 10 + 3 * i, 29), "1", "0")
        Next
        Assert.Equal(tall, top)
        Assert.Equal(New String("1"c, tall.Length), bottom)
        ' On row 29 the first run is a 1-pixel bar and the next a 2-pixel space, which puts bars 3
        ' pixels apart.
        Assert.Equal("12", Widths(bmp, 29).Substring(0, 2))
    End Sub
End Class
