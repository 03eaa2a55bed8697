Imports Xunit
Imports ZXing
Imports T = SELTANIA.RBarcode.Rbarcode1DWeb.tbarType

Public Class Code128Tests
    <Fact>
    Public Sub SetsBAndADrawEachOfTheirCharacters()
        ' Builds every printable ASCII character from space (32) to tilde (126), 95 in all, so the
        ' default set must draw each one and ZXing must return the same string.
        Dim printable As String = ""
        For c As Integer = 32 To 126
            printable &= Chr(c)
        Next
        Assert.Equal(printable, Read(NewBar(T.CODE128, printable), BarcodeFormat.CODE_128).Text)
        ' Tab, NUL and unit separator (31) exist only in set A, while capitals and "_" are shared
        ' with B, so forcing set A on the next line must still draw each character readably.
        Dim bar As Rbarcode1DWeb = NewBar(T.CODE128, "AB" & Chr(9) & "C" & Chr(0) & Chr(31) & "_")
        bar.BarCode128Set = Rbarcode1DWeb.tCode128Type.code128A
        Assert.Equal(bar.Code, Read(bar, BarcodeFormat.CODE_128).Text)
    End Sub

    ' EAN-128 draws FNC1 once after the start, which ZXing shows as "]C1".
    <Theory>
    <InlineData("0101234567890128")>
    <InlineData("10ABC123")>
    <InlineData("ab12345678cd")>
    <InlineData("123")>
    <InlineData("a" & vbTab & "b")>
    Public Sub Ean128SwitchesSetsAsTheDataNeeds(ByVal code As String)
        ' AssumeGS1 makes ZXing report the FNC1 as the "]C1" prefix; the inputs mix long digit
        ' runs, an odd digit count, lowercase that only set B has and a tab that only set A has.
        Assert.Equal("]C1" & code, Read(NewBar(T.EAN128, code), BarcodeFormat.CODE_128, Sub(o) o.AssumeGS1 = True).Text)
    End Sub
End Class
