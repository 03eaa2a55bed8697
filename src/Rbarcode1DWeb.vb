' Renders one-dimensional barcodes as an ASP.NET web control. Render names a GIF file, removes old
' ones, has saveToFile paint a bitmap, and then writes an img tag pointing at that file.
' paintBarcode clears the canvas and calls setWidths to fix the bar widths and height. It then
' runs the one Encode routine chosen by BarType, which turns Code into bar and space elements
' using the string tables and FindKey or FindItem. Every encoder draws through DrawCode,
' DrawCodeGuard and DrawOneBar, which share the pX cursor, narrowBar, wideBar, barHeightX and
' iCurExtraHeight. Encoders leave guard positions, the symbol's right edge and the display string
' in fields, which the text step of paintBarcode reads afterwards; the constructor must fill the
' tables before any paint, and setWidths must run before an encoder.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' All settings and all per-paint drawing state live in instance fields, so the cursor and guard
''' positions from one paint are overwritten by the next. Two paints running on one instance at once
''' would interleave them.
''' </summary>
Public Class Rbarcode1DWeb
    Inherits WebControl

    ' Internal Flags
    Private sImageFile As String
    ''' <summary>
    ''' When empty, image files are written relative to the process's current directory and cleaned
    ''' from it.
    ''' </summary>
    Private sImageDir As String
    ''' <summary>
    ''' Prepended as it stands to the bare file name in the img tag, so it needs its own trailing
    ''' separator. When empty, the tag points at the full local path.
    ''' </summary>
    Private sImageHTMLpath As String
    ''' <summary>
    ''' Full path of the image written by the last Render. It is kept so that later renders reuse
    ''' the same file name while that file still exists.
    ''' </summary>
    Private sTmpImg As String
    ''' <summary>
    ''' Minutes a generated image may stay on disk before DeleteOldImages removes it.
    ''' </summary>
    Private iImageAge As Int32 = 30
    Private bCreateImg As Boolean
    ''' <summary>
    ''' True only while saveToFile runs. paintBarcode then always draws the Demo overlay instead of
    ''' leaving it to Rnd.
    ''' </summary>
    Private bIsForFile As Boolean
    ''' <summary>
    ''' Horizontal drawing cursor in pixels. It starts at the left margin on each paint, and every
    ''' element, bar or space, moves it right by its own width.
    ''' </summary>
    Private pX As Integer
    ''' <summary>
    ''' Top edge of the bars while encoding. After encoding, paintBarcode moves it below the bars
    ''' and the text.
    ''' </summary>
    Private pY As Integer
    Private bDibuja As Boolean
    ''' <summary>
    ''' Pixel width of a narrow element, and of one module in the numeric patterns. setWidths sets
    ''' it from Xsize.
    ''' </summary>
    Private narrowBar As Integer
    ''' <summary>
    ''' Pixel width of a wide element, Xsize times Nsize. It is assigned only in setWidths.
    ''' </summary>
    Private wideBar As Integer
    ''' <summary>
    ''' Height in pixels actually used for bars: BarHeight when that is non-zero, otherwise derived
    ''' from the estimated width.
    ''' </summary>
    Private barHeightX As Integer
    ''' <summary>
    ''' Zero, the default, asks setWidths to derive the height from the estimated width.
    ''' </summary>
    Private iBarHeight As Integer
    Private bcode As String
    ''' <summary>
    ''' String printed with the bars. Encoders that append check characters or compress the value
    ''' set it; paintBarcode falls back to Code when it is still empty.
    ''' </summary>
    Private barCodeFinal As String
    Private topMargin As Integer
    Private leftMargin As Integer
    Private barfgcolor As Color = Color.Black
    Private barbgcolor As Color = Color.White
    Private textColor As Color = Color.Black
    Private textFont As Font = New Font(New FontFamily("Arial"), 8.0!)
    Private bTextOnTop As Boolean
    Private bShowText As Boolean
    Private bType As tbarType
    ''' <summary>
    ''' Supplement text as the Sup encoders received it, kept for drawing above the supplement. It
    ''' is cleared on each paint.
    ''' </summary>
    Private sFoundSup As String
    Private bCheckChar As Boolean
    Private xPostnetTall As Int32
    Private xPostnetShort As Int32
    ''' <summary>
    ''' These four x positions bound the two digit-text halves of EAN and UPC symbols. The x pair
    ''' spans the left half between the start guard and the centre guard, and the y pair spans the
    ''' right half.
    ''' </summary>
    Private xGuardBarLeft As Integer
    Private xGuardBarRight As Integer
    Private yGuardBarLeft As Integer
    Private yGuardBarRight As Integer
    ''' <summary>
    ''' X position where the main symbol ends, before any supplement. If it is still zero after
    ''' encoding, the encoder did not set it and the cursor position is used.
    ''' </summary>
    Private rightMargin2 As Integer
    Private xSupLeft As Integer
    Private xSupRight As Integer
    ''' <summary>
    ''' Offset of the supplement's top from the bar top, used when placing the supplement text.
    ''' </summary>
    Private ySupTop As Integer
    Private sSup As String
    Private bDrawGuardBars As Boolean
    ''' <summary>
    ''' Extra pixels added below every line DrawOneBar draws. It is non-zero only while
    ''' DrawCodeGuard runs.
    ''' </summary>
    Private iCurExtraHeight As Integer
    Private xGuardBarHeight As Integer
    ''' <summary>
    ''' Stored as the text "0" or "1". EncodeUpcE compares its numeric value with 1 to pick the
    ''' parity table.
    ''' </summary>
    Private sUPCESystem As String
    Private sCODABARStart As String
    Private sCODABARStop As String
    Private bSup2 As Boolean
    Private bSup5 As Boolean
    ''' <summary>
    ''' Read only for the CODE128 type; EAN128 picks its sets by itself.
    ''' </summary>
    Private code128Type As tCode128Type
    Private Xsize_def As Integer
    Private Nsize_def As Integer
    Private Isize_def As Integer
    Private Hsize_def As Double
    ''' <summary>
    ''' Estimated symbol width from setWidths. It is used only to derive barHeightX.
    ''' </summary>
    Private iMaxWidth As Integer
    Private iSeparator As Integer
    Private iSupHeight As Integer

    ''' <summary>
    ''' Filled in InitializeComponents by splitting on "ü". Most are key/pattern pairs searched with
    ''' FindKey. code128BarsTable, barCode128Table*, the parity tables and the two extension tables
    ''' are plain lists indexed by value or character code.
    ''' </summary>
    Private bar25Table() As String
    Private msiTable() As String
    Private code93Table() As String
    Private postnetTable() As String
    Private code128BarsTable() As String
    Private barCode128TableA() As String
    Private barCode128TableB() As String
    Private barCode128TableC() As String
    Private eanTableParity() As String
    Private eanTableC() As String
    Private eanTableB() As String
    Private eanTableA() As String
    Private upceSystem1Table() As String
    Private upceSystem0Table() As String
    Private code93ExtTable() As String
    Private bar39ExtTable() As String
    Private upcaTableC() As String
    Private upcaTableA() As String
    Private bar39Table() As String
    Private codeBarTable() As String
    Private code11Table() As String
    Private eanSupTableA() As String
    Private eanSupTableB() As String
    Private sup5ParityTable() As String

    ''' <summary>
    ''' Each length is the number of entries FindKey or FindItem scans, counted in pairs for the
    ''' key/pattern tables.
    ''' </summary>
    Private bar39TableLen As Integer
    Private bar25TableLen As Integer
    Private msiTableLen As Integer
    Private code11TableLen As Integer
    Private codeBarTableLen As Integer
    Private code93TableLen As Integer
    Private upcaTableALen As Integer
    Private postnetTableLen As Integer
    Private code128BarsTableLen As Integer
    Private barCode128TableALen As Integer
    Private barCode128TableBLen As Integer
    Private barCode128TableCLen As Integer
    Private eanTableParityLen As Integer
    Private eanTableCLen As Integer
    Private eanTableBLen As Integer
    Private eanTableALen As Integer
    Private upceSystem1TableLen As Integer
    Private upceSystem0TableLen As Integer
    Private eanSupTableALen As Integer
    Private eanSupTableBLen As Integer
    Private code93ExtTableLen As Integer
    Private bar39ExtTableLen As Integer
    Private upcaTableCLen As Integer

    ''' <summary>
    ''' Each value maps to one Encode routine in paintBarcode. EAN128 goes to EncodeCode128Smart,
    ''' which picks character sets itself and places the value-102 symbol first.
    ''' </summary>
    Public Enum tbarType
        BAR39
        BAR39EXT
        INTERLEAVED25
        CODE11
        CODABAR
        MSI
        UPCA
        IND25
        MAT25
        CODE93
        EAN13
        EAN8
        UPCE
        CODE128
        CODE93EXT
        POSTNET
        EAN128
    End Enum
    ''' <summary>
    ''' The three sets differ in start symbol, and those start symbols carry the values 103, 104 and
    ''' 105 into the check sum.
    ''' </summary>
    Public Enum tCode128Type
        code128A
        code128B
        code128C
    End Enum
    ''' <summary>
    ''' The values 0 and 1 are kept as the text "0" or "1" in sUPCESystem.
    ''' </summary>
    Public Enum tUPCESystem
        cSystem0
        cSystem1
    End Enum

    ''' <summary>
    ''' Fills the pattern tables and the defaults, which every encoder needs before the first paint.
    ''' </summary>
    Public Sub New()
        InitializeComponents()
    End Sub

    <Category("Appearance"), Description("Background color of the barcode")> Public Property BarBackColor() As Color
        Get
            Return barbgcolor
        End Get
        Set(ByVal Value As Color)
            barbgcolor = Value
        End Set
    End Property
    <Category("Appearance"), Description("Color of the modules (bars)")> Public Property BarForeColor() As Color
        Get
            Return barfgcolor
        End Get
        Set(ByVal Value As Color)
            barfgcolor = Value
        End Set
    End Property
    <Category("Format"), Description("Top margin (in pixels)")> Public Property BartopMargin() As Integer
        Get
            Return topMargin
        End Get
        Set(ByVal Value As Integer)
            topMargin = Value
        End Set
    End Property
    ''' <summary>
    ''' Also the left edge from which generic and Postnet text is centred, and the x position of the
    ''' Demo overlay.
    ''' </summary>
    <Category("Format"), Description("Left margin (in pixels)")> Public Property BarleftMargin() As Integer
        Get
            Return leftMargin
        End Get
        Set(ByVal Value As Integer)
            leftMargin = Value
        End Set
    End Property
    ''' <summary>
    ''' EAN-13, EAN-8, UPC-A and UPC-E append a computed check digit to this field itself when the
    ''' value is one digit short and BarCheckCharacter is on. Code therefore returns the longer
    ''' value after a paint, and later paints do not add another digit.
    ''' </summary>
    <Category("Data"), Description("Value to be encoded")> Public Property Code() As String
        Get
            Return bcode
        End Get
        Set(ByVal Value As String)
            bcode = Value
        End Set
    End Property
    ''' <summary>
    ''' Zero means height = estimated width × Hsize; any other value is used directly as pixels.
    ''' </summary>
    <Category("Format"), Description("Height of the modules (bars) in pixels")> Public Property BarHeight() As Integer
        Get
            Return iBarHeight
        End Get
        Set(ByVal Value As Integer)
            iBarHeight = Value
        End Set
    End Property
    <Category("Format"), Description("Barcoding symbology to use")> Public Property BarType() As tbarType
        Get
            Return bType
        End Get
        Set(ByVal Value As tbarType)
            bType = Value
        End Set
    End Property
    ''' <summary>
    ''' Tall bars start at the bar top. Short bars are drawn bottom-aligned with them, pushed down
    ''' by tall minus short.
    ''' </summary>
    <Category("Format"), Description("Height of Tall bars in Postnet symbols")> Public Property BarPostnetHeightTallBar() As Int32
        Get
            Return xPostnetTall
        End Get
        Set(ByVal Value As Int32)
            xPostnetTall = Value
        End Set
    End Property
    <Category("Format"), Description("Height of short bars in Postnet symbols")> Public Property BarPostnetHeightShortBar() As Int32
        Get
            Return xPostnetShort
        End Get
        Set(ByVal Value As Int32)
            xPostnetShort = Value
        End Set
    End Property
    ''' <summary>
    ''' Added below every element drawn through DrawCodeGuard: the EAN and UPC start, centre and end
    ''' guards, and all supplement bars.
    ''' </summary>
    <Category("Format"), Description("Additional length (in pixels) of the bar guards in EAN codes")> Public Property BarExtraHeight() As Int32
        Get
            Return xGuardBarHeight
        End Get
        Set(ByVal Value As Int32)
            xGuardBarHeight = Value
        End Set
    End Property
    ''' <summary>
    ''' Pixel width of a narrow element. Wide elements and the numeric widths 2 to 4 are multiples
    ''' of it.
    ''' </summary>
    <Category("Format"), Description("Size of modules (bar's width) in pixels")> Public Property Xsize() As Int32
        Get
            Return Xsize_def
        End Get
        Set(ByVal Value As Int32)
            Xsize_def = Value
        End Set
    End Property
    ''' <summary>
    ''' With BarHeight at 0, the height is CInt(estimated width × Hsize); the default is 0.45.
    ''' </summary>
    <Category("Format"), Description("Height of modules (bars) as multiplier of the length of the code")> Public Property Hsize() As Double
        Get
            Return Hsize_def
        End Get
        Set(ByVal Value As Double)
            Hsize_def = Value
        End Set
    End Property
    ''' <summary>
    ''' Multiplied by Xsize, this gives the gap after each Code 39 character, at least 1 pixel. It
    ''' also enters the width estimates for Code 39 and Code 93.
    ''' </summary>
    <Category("Format"), Description("Space between modules (bars) as multiplier of Isize")> Public Property Isize() As Int32
        Get
            Return Isize_def
        End Get
        Set(ByVal Value As Int32)
            Isize_def = Value
        End Set
    End Property
    ''' <summary>
    ''' A wide element is Xsize × Nsize pixels; the default is 2, so wide is twice narrow.
    ''' </summary>
    <Category("Format"), Description("Width of wide modules (bars), as multiplier of Isize")> Public Property Nsize() As Int32
        Get
            Return Nsize_def
        End Get
        Set(ByVal Value As Int32)
            Nsize_def = Value
        End Set
    End Property
    ''' <summary>
    ''' Pixels of empty space the cursor skips before a supplement.
    ''' </summary>
    <Category("Format"), Description("Distance between main code and the supplement")> Public Property BarSupSeparation() As Int32
        Get
            Return iSeparator
        End Get
        Set(ByVal Value As Int32)
            iSeparator = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets the supplement text's vertical place through ySupTop = bar height × (1 − value). The
    ''' default of 1 gives 0, the bar top.
    ''' </summary>
    <Category("Format"), Description("Height the supplement")> Public Property BarSupHeight() As Int32
        Get
            Return iSupHeight
        End Get
        Set(ByVal Value As Int32)
            iSupHeight = Value
        End Set
    End Property
    ''' <summary>
    ''' Read only for CODE128. The whole symbol uses set A, B or C, with no set changes.
    ''' </summary>
    <Category("Format"), Description("Code 128 character set")> Public Property BarCode128Set() As tCode128Type
        Get
            Return code128Type
        End Get
        Set(ByVal Value As tCode128Type)
            code128Type = Value
        End Set
    End Property
    ''' <summary>
    ''' The string goes through CBool, so "True", "False" or a number convert, and other text
    ''' throws. When both supplements are on, the 2-digit one is drawn.
    ''' </summary>
    <Category("Format"), Description("A 2 digits supplement for EAN codes")> Public Property BarUPCEANSupplement2() As String
        Get
            Return CStr(bSup2)
        End Get
        Set(ByVal Value As String)
            bSup2 = CBool(Value)
        End Set
    End Property
    <Category("Format"), Description("A 5 digits supplement for EAN codes")> Public Property BarUPCEANSupplement5() As String
        Get
            Return CStr(bSup5)
        End Get
        Set(ByVal Value As String)
            bSup5 = CBool(Value)
        End Set
    End Property
    ''' <summary>
    ''' Must be a key of the Codabar table (0–9, - $ : / . + A–D). It is drawn after the data and is
    ''' counted in the check sum.
    ''' </summary>
    <Category("Format"), Description("Stop character of codabar symbols")> Public Property BarCODABARStopChar() As String
        Get
            Return sCODABARStop
        End Get
        Set(ByVal Value As String)
            sCODABARStop = Value
        End Set
    End Property
    ''' <summary>
    ''' Follows the same rules as the stop character, but is drawn first.
    ''' </summary>
    <Category("Format"), Description("Start character of codabar symbols")> Public Property BarCODABARStartChar() As String
        Get
            Return sCODABARStart
        End Get
        Set(ByVal Value As String)
            sCODABARStart = Value
        End Set
    End Property
    ''' <summary>
    ''' Chooses which UPC-E parity table EncodeUpcE reads with the check digit.
    ''' </summary>
    <Category("Format"), Description("UPC System")> Public Property BarUPCESytem() As tUPCESystem
        Get
            Return CType(CInt(sUPCESystem), tUPCESystem)
        End Get
        Set(ByVal Value As tUPCESystem)
            sUPCESystem = CStr(CInt(Value))
        End Set
    End Property
    ''' <summary>
    ''' When non-empty, it replaces the digits that the UPC and EAN encoders would take from Code
    ''' for a supplement. It must then have exactly 2 or 5 characters for bars to be drawn.
    ''' </summary>
    <Category("Format"), Description("Supplement")> Public Property BarSupplement() As String
        Get
            Return sSup
        End Get
        Set(ByVal Value As String)
            sSup = Value
        End Set
    End Property
    ''' <summary>
    ''' Honoured only in the generic text layout, where the text is placed at y = 4. The EAN, UPC
    ''' and Postnet layouts ignore it.
    ''' </summary>
    <Category("Appearance"), Description("Paint value on the top of the barcode?")> Public Property BarTextOnTop() As Boolean
        Get
            Return bTextOnTop
        End Get
        Set(ByVal Value As Boolean)
            bTextOnTop = Value
        End Set
    End Property
    ''' <summary>
    ''' Turns off all printed text, including supplement digits, but not the Demo overlay.
    ''' </summary>
    <Category("Appearance"), Description("Paint value as text?")> Public Property BarDrawText() As Boolean
        Get
            Return bShowText
        End Get
        Set(ByVal Value As Boolean)
            bShowText = Value
        End Set
    End Property
    <Category("Appearance"), Description("Color of the text")> Public Property BarFontColor() As Color
        Get
            Return textColor
        End Get
        Set(ByVal Value As Color)
            textColor = Value
        End Set
    End Property
    <Category("Appearance"), Description("Font of the text")> Public Property BarFont() As Font
        Get
            Return textFont
        End Get
        Set(ByVal Value As Font)
            textFont = Value
        End Set
    End Property
    ''' <summary>
    ''' Each encoder applies it in its own way. Some append one check digit to the value, Code 93
    ''' adds two, Code 11 adds a second only beyond 10 characters, and Code 128 adds the Mod 103
    ''' symbol.
    ''' </summary>
    <Category("Format"), Description("Add checksum character?")> Public Property BarCheckCharacter() As Boolean
        Get
            Return bCheckChar
        End Get
        Set(ByVal Value As Boolean)
            bCheckChar = Value
        End Set
    End Property
    ''' <summary>
    ''' Selects the split-digit text layouts for EAN-13, UPC-A, EAN-8 and UPC-E. Guard bars are
    ''' extended by BarExtraHeight whether or not it is set.
    ''' </summary>
    <Category("Format"), Description("Add guard bars?")> Public Property BarguardBars() As Boolean
        Get
            Return bDrawGuardBars
        End Get
        Set(ByVal Value As Boolean)
            bDrawGuardBars = Value
        End Set
    End Property
    ''' <summary>
    ''' File name only, without a directory, of the last image Render produced.
    ''' </summary>
    <Category("Misc"), Description("Current image file")> Public ReadOnly Property ImageFile() As String
        Get
            Return sImageFile
        End Get
    End Property
    <Category("Misc"), Description("Image directory in HTML code")> Public Property ImageHTMLPrefix() As String
        Get
            Return sImageHTMLpath
        End Get
        Set(ByVal Value As String)
            sImageHTMLpath = Value
        End Set
    End Property
    ''' <summary>
    ''' In minutes; DeleteOldImages compares each file's last write time against it.
    ''' </summary>
    <Category("Misc"), Description("Delete gif file on server after X minutes")> Public Property ImageRetainTime() As Int32
        Get
            Return iImageAge
        End Get
        Set(ByVal Value As Int32)
            iImageAge = Value
        End Set
    End Property
    <Category("Misc"), Description("Local image directory")> Public Property LocalImageDirectory() As String
        Get
            Return sImageDir
        End Get
        Set(ByVal Value As String)
            sImageDir = Value
        End Set
    End Property

    ''' <summary>
    ''' Scans only the even slots of a key/pattern table and returns the pair number, so the pattern
    ''' sits at index × 2 + 1. It returns −1 when the key is absent, and callers that index without
    ''' checking rely on the character being present. Example: "3" in bar25Table is pair 3, whose
    ''' pattern is at index 7.
    ''' </summary>
    Private Function FindKey(ByVal e() As String, ByVal size As Integer, ByVal ch As String) As Integer
        Dim i As Integer
        For i = 0 To size - 1
            If e(i * 2) = ch Then
                Return i
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Returns a position in a flat table. For the Code 128 tables this equals the symbol value
    ''' used in the check sum, for example "A" in barCode128TableB is at 33. It returns −1 when the
    ''' item is absent.
    ''' </summary>
    Private Function FindItem(ByVal e() As String, ByVal size As Integer, ByVal ch As String) As Integer
        Dim i As Integer
        For i = 0 To size - 1
            If e(i) = ch Then
                Return i
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Returns the index of the first control character (below space) at or after i, or 9999 when
    ''' there is none. 9999 works as "past the end", so it can be compared with
    ''' FindLowercase's result. When neither function finds anything, both return 9999 and
    ''' "less than" is false.
    ''' </summary>
    Private Function FindControlChar(ByVal m As String, ByVal i As Integer) As Integer
        Dim n As Integer
        For n = i To Len(m) - 1
            If SubStr(m, n, 1) < " " Then
                Return n
            End If
        Next n
        Return 9999
    End Function
    ''' <summary>
    ''' Modulo-10 check digit that gives weight 3 to the rightmost digit and to every second digit
    ''' leftwards, and weight 1 to the rest. For "123456789012" the two sums are 22 and 26, and 22 ×
    ''' 3 + 26 = 92, so the digit is 10 − 2 = 8. It expects digits only, since it subtracts Asc("0")
    ''' from each character code.
    ''' </summary>
    Private Function checkFor25(ByVal text As String) As String
        Dim i, checkint As Integer
        Dim wOdd As Boolean = True
        Dim wTotal As Integer = 0
        Dim wPrev As Integer
        wPrev = 0
        For i = Len(text) - 1 To 0 Step -1
            If wOdd Then
                wTotal = wTotal + Asc(SubStr(text, i, 1)) - Asc("0")
            Else
                wPrev = wPrev + Asc(SubStr(text, i, 1)) - Asc("0")
            End If
            wOdd = Not wOdd
        Next
        wPrev = wTotal * 3 + wPrev
        checkint = wPrev Mod 10
        If checkint <> 0 Then
            checkint = 10 - checkint
        End If
        Return CStr(checkint)
    End Function
    Public Sub InitializeComponents()
        Me.Width = New System.Web.UI.WebControls.Unit(200)
        Me.Height = New System.Web.UI.WebControls.Unit(200)

        bDibuja = False
        bar39Table = Split("0ünnnwwnwnnü1üwnnwnnnnwü2ünnwwnnnnwü3üwnwwnnnnnü4ünnnwwnnnwü5üwnnwwnnnnü6ünnwwwnnnnü7ünnnwnnwnwü8üwnnwnnwnnü9ünnwwnnwnnüAüwnnnnwnnwüBünnwnnwnnwüCüwnwnnwnnnüDünnnnwwnnwüEüwnnnwwnnnüFünnwnwwnnnüGünnnnnwwnwüHüwnnnnwwnnüIünnwnnwwnnüJünnnnwwwnnüKüwnnnnnnwwüLünnwnnnnwwüMüwnwnnnnwnüNünnnnwnnwwüOüwnnnwnnwnüPünnwnwnnwnüQünnnnnnwwwüRüwnnnnnwwnüSünnwnnnwwnüTünnnnwnwwnüUüwwnnnnnnwüVünwwnnnnnwüWüwwwnnnnnnüXünwnnwnnnwüYüwwnnwnnnnüZünwwnwnnnnü-ünwnnnnwnwü.üwwnnnnwnnü ünwwnnnwnnü$ünwnwnwnnnü/ünwnwnnnwnü+ünwnnnwnwnü%ünnnwnwnwnü*ünwnnwnwnn", "ü")
        bar39TableLen = 44
        bar25Table = Split("0ünnwwnü1üwnnnwü2ünwnnwü3üwwnnnü4ünnwnwü5üwnwnnü6ünwwnnü7ünnnwwü8üwnnwnü9ünwnwn", "ü")
        bar25TableLen = 10
        msiTable = Split("0ünwnwnwnwü1ünwnwnwwnü2ünwnwwnnwü3ünwnwwnwnü4ünwwnnwnwü5ünwwnnwwnü6ünwwnwnnwü7ünwwnwnwnü8üwnnwnwnwü9üwnnwnwwn", "ü")
        msiTableLen = 10
        code11Table = Split("0ünnnnwü1üwnnnwü2ünwnnwü3üwwnnnü4ünnwnwü5üwnwnnü6ünwwnnü7ünnnwwü8üwnnwnü9üwnnnnü-ünnwnn", "ü")
        code11TableLen = 11
        codeBarTable = Split("0ünnnnnwwü1ünnnnwwnü2ünnnwnnwü3üwwnnnnnü4ünnwnnwnü5üwnnnnwnü6ünwnnnnwü7ünwnnwnnü8ünwwnnnnü9üwnnwnnnü-ünnnwwnnü$ünnwwnnnü:üwnnnwnwü/üwnwnnnwü.üwnwnwnnü+ünnwnwnwüAünnwwnwnüBünwnwnnwüCünnnwnwwüDünnnwwwn", "ü")
        codeBarTableLen = 20
        code93Table = Split("0ü131112ü1ü111213ü2ü111312ü3ü111411ü4ü121113ü5ü121212ü6ü121311ü7ü111114ü8ü131211ü9ü141111üAü211113üBü211212üCü211311üDü221112üEü221211üFü231111üGü112113üHü112212üIü112311üJü122112üKü132111üLü111123üMü111222üNü111321üOü121122üPü131121üQü212112üRü212211üSü211122üTü211221üUü221121üVü222111üWü112122üXü112221üYü122121üZü123111ü-ü121131ü.ü311112ü ü311211ü$ü321111ü/ü112131ü+ü113121ü%ü211131ü_1ü121221ü_2ü312111ü_3ü311121ü_4ü122211", "ü")
        code93TableLen = 47
        upcaTableA = Split("0ü3211ü1ü2221ü2ü2122ü3ü1411ü4ü1132ü5ü1231ü6ü1114ü7ü1312ü8ü1213ü9ü3112", "ü")
        upcaTableALen = 10
        upcaTableC = Split("0ü3211ü1ü2221ü2ü2122ü3ü1411ü4ü1132ü5ü1231ü6ü1114ü7ü1312ü8ü1213ü9ü3112", "ü")
        upcaTableCLen = 10
        eanSupTableA = Split("0ü3211ü1ü2221ü2ü2122ü3ü1411ü4ü1132ü5ü1231ü6ü1114ü7ü1312ü8ü1213ü9ü3112", "ü")
        eanSupTableALen = 10
        eanSupTableB = Split("0ü1123ü1ü1222ü2ü2212ü3ü1141ü4ü2311ü5ü1321ü6ü4111ü7ü2131ü8ü3121ü9ü2113", "ü")
        eanSupTableBLen = 10
        bar39ExtTable = Split("%Uü$Aü$Bü$Cü$Dü$Eü$Fü$Gü$Hü$Iü$Jü$Kü$Lü$Mü$Nü$Oü$Pü$Qü$Rü$Sü$Tü$Uü$Vü$Wü$Xü$Yü$Zü%Aü%Bü%Cü%Dü%Eü ü/Aü/Bü/Cü/Dü/Eü/Fü/Gü/Hü/Iü/Jü/Kü/Lü-ü.ü/Oü0ü1ü2ü3ü4ü5ü6ü7ü8ü9ü/Zü%Fü%Gü%Hü%Iü%Jü%VüAüBüCüDüEüFüGüHüIüJüKüLüMüNüOüPüQüRüSüTüUüVüWüXüYüZü%Kü%Lü%Mü%Nü%Oü%Wü+Aü+Bü+Cü+Dü+Eü+Fü+Gü+Hü+Iü+Jü+Kü+Lü+Mü+Nü+Oü+Pü+Qü+Rü+Sü+Tü+Uü+Vü+Wü+Xü+Yü+Zü%Pü%Qü%Rü%Sü%T", "ü")
        bar39ExtTableLen = 128
        code93ExtTable = Split("_2Uü_1Aü_1Bü_1Cü_1Dü_1Eü_1Fü_1Gü_1Hü_1Iü_1Jü_1Kü_1Lü_1Mü_1Nü_1Oü_1Pü_1Qü_1Rü_1Sü_1Tü_1Uü_1Vü_1Wü_1Xü_1Yü_1Zü_2Aü_2Bü_2Cü_2Dü_2Eü ü_3Aü_3Bü_3Cü_3Dü_3Eü_3Fü_3Gü_3Hü_3Iü_3Jü_3Kü_3Lü-ü.ü_3Oü0ü1ü2ü3ü4ü5ü6ü7ü8ü9ü_3Zü_2Fü_2Gü_2Hü_2Iü_2Jü_2VüAüBüCüDüEüFüGüHüIüJüKüLüMüNüOüPüQüRüSüTüUüVüWüXüYüZü_2Kü_2Lü_2Mü_2Nü_2Oü_2Wü_4Aü_4Bü_4Cü_4Dü_4Eü_4Fü_4Gü_4Hü_4Iü_4Jü_4Kü_4Lü_4Mü_4Nü_4Oü_4Pü_4Qü_4Rü_4Sü_4Tü_4Uü_4Vü_4Wü_4Xü_4Yü_4Zü_2Pü_2Qü_2Rü_2Sü_2T", "ü")
        code93ExtTableLen = 128
        upceSystem0Table = Split("EEEOOOüEEOEOOüEEOOEOüEEOOOEüEOEEOOüEOOEEOüEOOOEEüEOEOEOüEOEOOEüEOOEOE", "ü")
        upceSystem0TableLen = 10
        upceSystem1Table = Split("OOOEEEüOOEOEEüOOEEOEüOOEEEOüOEOOEEüOEEOOEüOEEEOOüOEOEOEüOEOEEOüOEEOEO", "ü")
        upceSystem1TableLen = 10
        eanTableA = Split("0ü3211ü1ü2221ü2ü2122ü3ü1411ü4ü1132ü5ü1231ü6ü1114ü7ü1312ü8ü1213ü9ü3112", "ü")
        eanTableALen = 10
        eanTableB = Split("0ü1123ü1ü1222ü2ü2212ü3ü1141ü4ü2311ü5ü1321ü6ü4111ü7ü2131ü8ü3121ü9ü2113", "ü")
        eanTableBLen = 10
        eanTableC = Split("0ü3211ü1ü2221ü2ü2122ü3ü1411ü4ü1132ü5ü1231ü6ü1114ü7ü1312ü8ü1213ü9ü3112", "ü")
        eanTableCLen = 10
        eanTableParity = Split("AAAAAüABABBüABBABüABBBAüBAABBüBBAABüBBBAAüBABABüBABBAüBBABA", "ü")
        eanTableParityLen = 10
        sup5ParityTable = Split("EEOOOüEOEOOüEOOEOüEOOOEüOEEOOüOOEEOüOOOEEüOEOEOüOEOOEüOOEOE", "ü")
        code128BarsTable = Split("212222ü222122ü222221ü121223ü121322ü131222ü122213ü122312ü132212ü221213ü221312ü231212ü112232ü122132ü122231ü113222ü123122ü123221ü223211ü221132ü221231ü213212ü223112ü312131ü311222ü321122ü321221ü312212ü322112ü322211ü212123ü212321ü232121ü111323ü131123ü131321ü112313ü132113ü132311ü211313ü231113ü231311ü112133ü112331ü132131ü113123ü113321ü133121ü313121ü211331ü231131ü213113ü213311ü213131ü311123ü311321ü331121ü312113ü312311ü332111ü314111ü221411ü431111ü111224ü111422ü121124ü121421ü141122ü141221ü112214ü112412ü122114ü122411ü142112ü142211ü241211ü221114ü413111ü241112ü134111ü111242ü121142ü121241ü114212ü124112ü124211ü411212ü421112ü421211ü212141ü214121ü412121ü111143ü111341ü131141ü114113ü114311ü411113ü411311ü113141ü114131ü311141ü411131", "ü")
        code128BarsTableLen = 103
        'Table 128 starts here
        barCode128TableA = Split(" ü!ü""ü#ü$ü%ü&ü'ü(ü)ü*ü+ü,ü-ü.ü/ü0ü1ü2ü3ü4ü5ü6ü7ü8ü9ü:ü;ü<ü=ü>ü?ü@üAüBüCüDüEüFüGüHüIüJüKüLüMüNüOüPüQüRüSüTüUüVüWüXüYüZü[ü\ü]ü^ü_ü" & Chr(0) & "ü" & Chr(1) & "ü" & Chr(2) & "ü" & Chr(3) & "ü" & Chr(4) & "ü" & Chr(5) & "ü" & Chr(6) & "ü" & Chr(7) & "ü" & Chr(8) & "ü" & Chr(9) & "ü" & Chr(10) & "ü" & Chr(11) & "ü" & Chr(12) & "ü" & Chr(13) & "ü" & Chr(14) & "ü" & Chr(15) & "ü" & Chr(16) & "ü" & Chr(17) & "ü" & Chr(18) & "ü" & Chr(19) & "ü" & Chr(20) & "ü" & Chr(21) & "ü" & Chr(22) & "ü" & Chr(23) & "ü" & Chr(24) & "ü" & Chr(25) & "ü" & Chr(26) & "ü" & Chr(27) & "ü" & Chr(28) & "ü" & Chr(29) & "ü" & Chr(30) & "ü" & Chr(31) & "ü_96ü_97ü_98ü_99ü_100ü_101ü_102", "ü")
        barCode128TableALen = 103
        barCode128TableB = Split(" ü!ü""ü#ü$ü%ü&ü'ü(ü)ü*ü+ü,ü-ü.ü/ü0ü1ü2ü3ü4ü5ü6ü7ü8ü9ü:ü;ü<ü=ü>ü?ü@üAüBüCüDüEüFüGüHüIüJüKüLüMüNüOüPüQüRüSüTüUüVüWüXüYüZü[ü\ü]ü^ü_ü`üaübücüdüeüfügühüiüjükülümünüoüpüqürüsütüuüvüwüxüyüzü{ü|ü}ü~ü" & Chr(127) & "ü_96ü_97ü_98ü_99ü_100ü_101ü_102", "ü")
        barCode128TableBLen = 103
        barCode128TableC = Split("00ü01ü02ü03ü04ü05ü06ü07ü08ü09ü10ü11ü12ü13ü14ü15ü16ü17ü18ü19ü20ü21ü22ü23ü24ü25ü26ü27ü28ü29ü30ü31ü32ü33ü34ü35ü36ü37ü38ü39ü40ü41ü42ü43ü44ü45ü46ü47ü48ü49ü50ü51ü52ü53ü54ü55ü56ü57ü58ü59ü60ü61ü62ü63ü64ü65ü66ü67ü68ü69ü70ü71ü72ü73ü74ü75ü76ü77ü78ü79ü80ü81ü82ü83ü84ü85ü86ü87ü88ü89ü90ü91ü92ü93ü94ü95ü96ü97ü98ü99ü_100ü_101ü_102", "ü")
        barCode128TableCLen = 103
        postnetTable = Split("0ü11000ü1ü00011ü2ü00101ü3ü00110ü4ü01001ü5ü01010ü6ü01100ü7ü10001ü8ü10010ü9ü10100", "ü")
        postnetTableLen = 10
        'Defaults
        bCreateImg = True
        bIsForFile = False
        narrowBar = 1
        pX = 0
        pY = 0
        leftMargin = 10
        topMargin = 10
        bType = tbarType.BAR39
        xPostnetTall = 20
        xPostnetShort = 10
        bDrawGuardBars = True
        sUPCESystem = "1"
        sCODABARStart = "A"
        sCODABARStop = "B"
        bSup2 = False
        bSup5 = False
        code128Type = tCode128Type.code128B
        bCheckChar = True
        Xsize_def = 1
        Nsize_def = 2
        Isize_def = 1
        Hsize_def = 0.45
        iMaxWidth = 0
        iSeparator = 10
        iSupHeight = 1
        xGuardBarHeight = 10
        'Init random number generator
        Randomize()

        bcode = "123456789012"
        bShowText = True
    End Sub

    ''' <summary>
    ''' Draws a bar as bsize one-pixel vertical lines side by side, running from bar_H down
    ''' barHeightX − 1 + iCurExtraHeight pixels. A space draws nothing, but both bars and spaces
    ''' advance pX by bsize, which is how spaces take up width.
    ''' </summary>
    Private Sub DrawOneBar(ByVal g As Graphics, ByVal bsize As Int32, ByVal is_a_bar As Boolean, ByVal bar_H As Integer)
        Dim pen1 As Pen
        Dim pt1, pt2 As System.Drawing.PointF

        If is_a_bar Then
            Dim counter As Integer

            pen1 = New Pen(barfgcolor, 1.0!)
            For counter = 0 To bsize - 1
                pt1 = New System.Drawing.PointF(pX + counter, bar_H)
                pt2 = New System.Drawing.PointF(pX + counter, bar_H + barHeightX - 1 + iCurExtraHeight)
                g.DrawLine(pen1, pt1, pt2)
            Next
            pen1.Dispose()
        End If
        pX = pX + bsize
    End Sub
    ''' <summary>
    ''' Paints onto a new bitmap sized by the numeric Width and Height values, 200 × 200 by default,
    ''' and saves it in the named format.
    ''' </summary>
    Public Function saveToFile(ByVal filename As String, ByVal fformat As String) As Int32
        Dim w As Integer = CInt(Width.Value)
        Dim h As Integer = CInt(Height.Value)
        Dim bmp As New Bitmap(w, h)
        Dim g As Graphics = Graphics.FromImage(bmp)
        ' From here on, any error jumps to L1, which returns Err.Number and resumes at the
        ' disposal. A successful run returns 0, the function's default value.
        On Error GoTo L1

        bCreateImg = False
        ' Set before painting so that paintBarcode treats this paint as file output.
        bIsForFile = True
        paintBarcode(g)
        ' Format names are matched exactly and in upper case. Any other string still paints the
        ' bitmap but writes no file, and the function still returns 0.
        If fformat = "JPEG" Then bmp.Save(filename, System.Drawing.Imaging.ImageFormat.Jpeg)
        If fformat = "GIF" Then bmp.Save(filename, System.Drawing.Imaging.ImageFormat.Gif)
        If fformat = "PNG" Then bmp.Save(filename, System.Drawing.Imaging.ImageFormat.Png)

        bIsForFile = False
L0:
        g.Dispose()
        bmp.Dispose()
        Exit Function
L1:
        saveToFile = Err.Number
        Resume L0

    End Function
    ''' <summary>
    ''' Draws one bar per character of text: "1" is tall, and "0" is short with its bottom aligned
    ''' to the tall bars. Every character moves the cursor by narrowBar + wideBar, which is 3 pixels
    ''' with the defaults.
    ''' </summary>
    Private Sub EncodePostnet(ByVal g As Graphics, ByVal text As String, ByVal upperY As Integer)
        Dim code As String
        Dim xTall, xShort As Integer
        Dim i As Integer
        xShort = xPostnetShort
        xTall = xPostnetTall

        Dim tall1 As Pen
        Dim tshort1 As Pen
        Dim tall2 As System.Drawing.PointF
        Dim tall3 As System.Drawing.PointF
        Dim tshort2 As System.Drawing.PointF
        Dim tshort3 As System.Drawing.PointF

        For i = 1 To Len(text)
            code = SubStr(text, i - 1, 1)
            If code = "0" Then
                tshort1 = New Pen(barfgcolor, 1.0!)
                tshort2 = New System.Drawing.PointF(pX, upperY + (xTall - xShort))
                tshort3 = New System.Drawing.PointF(pX + narrowBar - 1, upperY + xTall - 1)
                g.DrawLine(tshort1, tshort2, tshort3)
            End If
            If code = "1" Then
                tall1 = New Pen(barfgcolor, 1.0!)
                tall2 = New System.Drawing.PointF(pX, upperY)
                tall3 = New System.Drawing.PointF(pX + narrowBar - 1, upperY + xTall - 1)
                g.DrawLine(tall1, tall2, tall3)
            End If
            pX = pX + narrowBar
            pX = pX + wideBar
        Next
    End Sub
    ''' <summary>
    ''' Draws a tall frame bar, five bars for each digit from postnetTable, an optional check digit
    ''' and a closing frame bar. Check example: "12345" sums to 15, 15 Mod 10 = 5, so the check
    ''' digit is 10 − 5 = 5.
    ''' </summary>
    Private Sub EncodePostnetCode(ByVal g As Graphics)
        Dim code As String
        Dim checkint As Integer
        Dim str As String
        Dim i As Integer
        Dim barCode As Integer = 0
        Dim ctotal As Integer = 0
        str = bcode
        EncodePostnet(g, "1", pY)
        For i = Len(bcode) - 1 To 0 Step -1
            code = SubStr(bcode, i, 1)
            ' FindKey on postnetTable returns the digit's own value, so this loop sums the digits.
            ctotal = ctotal + FindKey(postnetTable, postnetTableLen, code)
        Next
        checkint = ctotal Mod 10
        If checkint <> 0 Then checkint = 10 - checkint
        If bCheckChar Then str = str & CStr(checkint)
        For i = 0 To Len(str) - 1
            code = SubStr(str, i, 1)
            barCode = FindKey(postnetTable, postnetTableLen, code)
            ' Each digit's five-character 0/1 pattern is handed to EncodePostnet.
            EncodePostnet(g, postnetTable(barCode * 2 + 1), pY)
        Next
        EncodePostnet(g, "1", pY)
    End Sub
    ''' <summary>
    ''' Interleaved 2 of 5 draws digits in pairs between start and stop patterns. The first digit's
    ''' five widths become bars, and the second digit's widths become the spaces between them.
    ''' </summary>
    Private Sub EncodeInter25(ByVal g As Graphics)
        Dim code, code2 As String
        Dim number As Integer
        Dim str As String
        Dim doOdd As Boolean
        Dim i, a As Integer
        Dim m As Integer = 0
        Dim n As Integer = 0
        code = ""
        code2 = ""

        'startcode
        str = bcode
        DrawCode(g, "bwbw", "nnnn")
        ' The digit count, after any check digit, must be even for pairing. With a check digit, an
        ' even-length value gets a leading 0 (4 digits + 0 + check = 6); without one, an
        ' odd-length value gets the 0.
        If Len(bcode) Mod 2 = 0 And bCheckChar Then str = "0" & bcode 'add leading 0
        If Len(bcode) Mod 2 = 1 And Not bCheckChar Then str = "0" & bcode 'add leading 0
        Dim even As Integer = 0
        Dim odd As Integer = 0
        doOdd = True
        ' Weights run from the right: 3 for the rightmost digit and every second one (summed in
        ' even), and 1 for the others. Example "01234": 3 × (4 + 2 + 0) + (3 + 1) = 22, so the
        ' check is 8, giving "012348".
        For i = Len(str) - 1 To 0 Step -1
            code = SubStr(str, i, 1)
            If doOdd Then
                even = even + FindKey(bar25Table, bar25TableLen, code)
            Else
                odd = odd + FindKey(bar25Table, bar25TableLen, code)
            End If
            doOdd = Not doOdd
        Next
        number = even * 3 + odd
        number = number Mod 10
        If number <> 0 Then number = 10 - number ' calculate checksum
        If bCheckChar Then str = str & CStr(number)

        ' Each pass consumes two digits.
        For i = 0 To Len(str) - 1 Step 2 ' draw pairs of bars
            code = SubStr(str, i, 1)
            code2 = SubStr(str, i + 1, 1)
            m = FindKey(bar25Table, bar25TableLen, code)
            n = FindKey(bar25Table, bar25TableLen, code2)

            ' Alternates one bar from the first digit with one space from the second, so the
            ' pair's ten elements interleave.
            For a = 0 To 4
                DrawCode(g, "b", SubStr(bar25Table(m * 2 + 1), a, 1))
                DrawCode(g, "w", SubStr(bar25Table(n * 2 + 1), a, 1))
            Next
        Next
        DrawCode(g, "bwb", "wnn")
        ' Includes the leading 0 and the check digit, so the printed text matches the bars.
        barCodeFinal = str
    End Sub
    ''' <summary>
    ''' Industrial 2 of 5 carries data only in the bars. Each digit's five widths become bars, and
    ''' each bar is followed by a fixed wide space.
    ''' </summary>
    Private Sub EncodeInd25(ByVal g As Graphics)
        Dim code As String
        Dim number As Integer
        Dim str As String
        Dim doOdd As Boolean
        Dim i, a As Integer
        Dim m As Integer = 0
        str = bcode
        DrawCode(g, "bwbwbw", "wwwwnw") 'start codes
        Dim evens As Integer = 0
        Dim odds As Integer = 0
        doOdd = True
        For i = Len(str) - 1 To 0 Step -1
            code = SubStr(str, i, 1)
            If doOdd Then
                ' FindKey gives 0 to 9 for a digit, and Asc of that number's text minus 48 gives the
                ' same value back.
                evens = evens + Asc(FindKey(bar25Table, bar25TableLen, code)) - 48
            Else
                odds = odds + Asc(FindKey(bar25Table, bar25TableLen, code)) - 48
            End If
            doOdd = Not doOdd
        Next
        number = evens * 3 + odds
        number = number Mod 10
        If number <> 0 Then number = 10 - number ' calculate checksum
        If bCheckChar Then str = str & CStr(number)

        For i = 0 To Len(str) - 1
            code = SubStr(str, i, 1)
            m = FindKey(bar25Table, bar25TableLen, code)
            If m >= 0 Then
                ' Characters not in the table are skipped here; each digit draws five bars.
                For a = 0 To Len(bar25Table(m * 2 + 1)) - 1
                    DrawCode(g, "b", SubStr(bar25Table(m * 2 + 1), a, 1))
                    DrawCode(g, "w", "w")
                Next
            End If
        Next
        DrawCode(g, "bwbwb", "wwnww") 'stop codes
    End Sub
    ''' <summary>
    ''' Draws the start guard, six left digits from table A that begin with a space, a centre guard,
    ''' the rest from table C that begin with a bar, and an end guard. It records the guard x
    ''' positions for the text layout.
    ''' </summary>
    Private Sub EncodeUpcA(ByVal g As Graphics)
        Dim code As String
        Dim i As Integer
        Dim m As Integer = 0
        ' An 11-digit Code gets its check digit appended to bcode itself, so the value stays 12
        ' digits for later paints.
        If Len(bcode) = 11 And bCheckChar Then
            bcode = bcode & checkFor25(bcode)
        End If
        ' Guards go through DrawCodeGuard so they hang BarExtraHeight pixels below the digit bars.
        DrawCodeGuard(g, "bwb", "nnn", 0)
        xGuardBarLeft = pX
        For i = 0 To Len(bcode) - 1
            code = SubStr(bcode, i, 1)
            m = -1
            ' The left half uses "wbwb" and the right half "bwbw": the same width tables, with bar
            ' and space colours swapped.
            If i <= 5 Then
                m = FindKey(upcaTableA, upcaTableALen, code)
                DrawCode(g, "wbwb", upcaTableA(m * 2 + 1))
            Else
                m = FindKey(upcaTableC, upcaTableCLen, code)
                DrawCode(g, "bwbw", upcaTableC(m * 2 + 1))
            End If
            ' After the sixth digit, the end of the left half and the start of the right half are
            ' recorded around the centre guard.
            If i = 5 Then
                xGuardBarRight = pX
                DrawCodeGuard(g, "wbwbw", "nnnnn", 0)
                yGuardBarLeft = pX
            End If
        Next
        yGuardBarRight = pX
        DrawCodeGuard(g, "bwb", "nnn", 0)
        rightMargin2 = pX
        ' Supplement digits come from Code starting at its second character, unless BarSupplement
        ' is set; in that case EncodeSup2 or EncodeSup5 use it instead.
        If bSup2 Then
            EncodeSup2(g, SubStr(bcode, 1, 2))
        ElseIf bSup5 Then
            EncodeSup5(g, SubStr(bcode, 1, 5))
        End If
    End Sub
    ''' <summary>
    ''' The first digit has no bars of its own. It selects a row of eanTableParity, which decides
    ''' whether each of digits 3 to 7 uses table B or table A. Digit 2 always uses table A, and
    ''' digits 8 to 13 use table C.
    ''' </summary>
    Private Sub EncodeEAN13(ByVal g As Graphics)
        Dim code As String
        Dim i As Integer
        Dim table() As String
        Dim m As Integer = 0
        Dim parity As String
        If Len(bcode) = 12 And bCheckChar Then
            bcode = bcode & checkFor25(bcode)
        End If
        ' With fewer than 13 digits nothing is drawn, and paint then prints Code at the cursor
        ' position.
        If Len(bcode) < 13 Then Return
        DrawCodeGuard(g, "bwb", "nnn", 0)
        xGuardBarLeft = pX
        ' Val reads the first digit. For example, the default "1234567890128" selects parity row
        ' 1.
        parity = eanTableParity(CInt(Val(SubStr(bcode, 0, 1))))
        m = FindKey(eanTableA, eanTableALen, SubStr(bcode, 1, 1))
        DrawCode(g, "wbwb", eanTableA(m * 2 + 1))
        For i = 2 To 11
            code = SubStr(bcode, i, 1)
            m = -1
            If i <= 6 Then
                table = eanTableA
                If SubStr(parity, i - 2, 1) = "B" Then table = eanTableB
                m = FindKey(table, eanTableBLen, code)
                DrawCode(g, "wbwb", table(m * 2 + 1))
            Else
                m = FindKey(eanTableC, eanTableCLen, code)
                DrawCode(g, "bwbw", eanTableC(m * 2 + 1))
            End If
            If i = 6 Then
                xGuardBarRight = pX
                DrawCodeGuard(g, "wbwbw", "nnnnn", 0)
                yGuardBarLeft = pX
            End If
        Next
        ' The thirteenth digit, which may be the appended check digit, is drawn after the loop
        ' with table C.
        m = FindKey(eanTableC, eanTableCLen, SubStr(bcode, 12, 1))
        DrawCode(g, "bwbw", eanTableC(m * 2 + 1))
        yGuardBarRight = pX
        DrawCodeGuard(g, "bwb", "nnn", 0)
        ' Recorded before any supplement, so text layouts can place the check digit just right of
        ' the main symbol.
        rightMargin2 = pX
        If bSup2 Then
            EncodeSup2(g, SubStr(bcode, 2, 2))
        ElseIf bSup5 Then
            EncodeSup5(g, SubStr(bcode, 2, 5))
        End If
    End Sub
    ''' <summary>
    ''' Encodes the whole value in the single set chosen by BarCode128Set. Each symbol's value is
    ''' its position in that set's table, and it is drawn with the six-width pattern at the same
    ''' position in code128BarsTable.
    ''' </summary>
    Private Sub EncodeCode128(ByVal g As Graphics)
        Dim code As String
        Dim patt_value, i As Integer
        Dim number As Integer = 0
        patt_value = 0
        Dim code_128c As String
        ' table and number_char start as set A with start value 103, and the checks below switch
        ' them to B (104) or C (105). number_char begins at the start value because the check sum
        ' counts the start symbol with weight 1.
        Dim table() As String = barCode128TableA
        If code128Type = tCode128Type.code128B Then
            table = barCode128TableB
        End If
        Dim number_char As Integer = 103

        If code128Type = tCode128Type.code128B Then
            table = barCode128TableB
            number_char = 104
        End If
        If code128Type = tCode128Type.code128C Then
            table = barCode128TableC
            number_char = 105
        End If

        'startcode
        If code128Type = tCode128Type.code128B Then
            DrawCode(g, "bwbwbw", "211214")
        End If
        If code128Type = tCode128Type.code128C Then
            DrawCode(g, "bwbwbw", "211232")
        End If
        If Not (code128Type = tCode128Type.code128B) And Not (code128Type = tCode128Type.code128C) Then
            DrawCode(g, "bwbwbw", "211412")
        End If

        ' Weight of the next symbol in the check sum. The start symbol is already counted in
        ' number_char.
        Dim number_char_pos As Integer = 1
        Dim number_mod As Integer

        For i = 0 To Len(bcode) - 1
            code = SubStr(bcode, i, 1)
            If code128Type = tCode128Type.code128C Then
                code_128c = code
                ' Set C takes two digits per symbol, so the index moves here and once more at
                ' Next.
                i = i + 1

                If i < Len(bcode) Then
                    code_128c = code_128c + SubStr(bcode, i, 1)
                Else
                    ' With an odd digit count the last digit cannot form a pair. The symbol with
                    ' value 100 (CODE B) is drawn and counted at its own weight, and then the
                    ' digit is looked up as Val + 16, its value in set B. Example: "123" draws 12,
                    ' then CODE B, then 19 for the 3.
                    number = FindItem(barCode128TableC, barCode128TableCLen, "_100")
                    number_char = number_char + number * number_char_pos
                    number_char_pos = number_char_pos + 1
                    DrawCode(g, "bwbwbw", code128BarsTable(number))
                    code_128c = "" & (Val(code_128c) + 16)
                End If
                ' Pairs that are not in the table, such as non-digits, draw nothing.
                number = FindItem(barCode128TableC, barCode128TableCLen, code_128c)

                If number >= 0 Then
                    DrawCode(g, "bwbwbw", code128BarsTable(number))
                    number_char = number_char + number * number_char_pos
                End If
            Else
                number_mod = barCode128TableALen
                If code128Type = tCode128Type.code128B Then number_mod = barCode128TableBLen
                number = FindItem(table, number_mod, code)
                If number >= 0 Then
                    DrawCode(g, "bwbwbw", code128BarsTable(number))
                    number_char = number_char + number * number_char_pos
                End If
            End If
            number_char_pos = number_char_pos + 1
        Next
        ' Example: "12" in set C gives 105 + 12 × 1 = 117, and 117 Mod 103 = 14.
        If bCheckChar Then
            patt_value = number_char Mod 103
            DrawCode(g, "bwbwbw", code128BarsTable(patt_value))
        End If
        ' Stop pattern of seven elements, ending on a bar.
        DrawCode(g, "bwbwbwb", "2331112") 'termination bar
    End Sub
    ''' <summary>
    ''' Returns the first a–z at or after startPos, or 9999 when there is none, matching
    ''' FindControlChar's no-match value.
    ''' </summary>
    Private Function FindLowercase(ByVal text As String, ByVal startPos As Integer) As Integer
        Dim i As Integer
        For i = startPos To Len(text) - 1
            If SubStr(text, i, 1) >= "a" And SubStr(text, i, 1) <= "z" Then
                Return i
            End If
        Next
        Return 9999
    End Function
    ''' <summary>
    ''' Chooses the set for the text from startPos onward. It picks C when the next four characters
    ''' are all digits, A when a control character comes before the next lowercase letter, and B
    ''' otherwise. Example: "AB" &amp; Chr(1) &amp; "c" from position 0 gives A, since the control
    ''' character is at 2 and "c" is at 3.
    ''' </summary>
    Private Function GetCode128CodeSet(ByVal text As String, ByVal startPos As Integer) As tCode128Type
        Dim smartCode128 As tCode128Type

        ' With fewer than four characters remaining, set C is never chosen.
        If Len(text) >= startPos + 4 AndAlso (IsNumber(SubStr(text, startPos, 1)) And IsNumber(SubStr(text, startPos + 1, 1)) And _
                IsNumber(SubStr(text, startPos + 2, 1)) And IsNumber(SubStr(text, startPos + 3, 1))) Then
            smartCode128 = tCode128Type.code128C
        ElseIf FindControlChar(text, startPos) < FindLowercase(text, startPos) Then
            smartCode128 = tCode128Type.code128A
        Else
            smartCode128 = tCode128Type.code128B
        End If
        Return smartCode128
    End Function
    ''' <summary>
    ''' Lets the value carry function symbols. Chr(196), Chr(197), Chr(200), Chr(201) and Chr(202)
    ''' become the table tokens for values 96, 97, 100, 101 and 102, and every other character is
    ''' returned unchanged.
    ''' </summary>
    Private Function ConvertCharCode128(ByVal ch1 As String) As String
        Dim CHR202 As String = "" & Chr(202)
        Dim CHR197 As String = "" & Chr(197)
        Dim CHR196 As String = "" & Chr(196)
        Dim CHR201 As String = "" & Chr(201)
        Dim CHR200 As String = "" & Chr(200)

        If ch1 = CHR202 Then ch1 = "_102"
        If ch1 = CHR201 Then ch1 = "_101"
        If ch1 = CHR200 Then ch1 = "_100"
        If ch1 = CHR197 Then ch1 = "_97"
        If ch1 = CHR196 Then ch1 = "_96"
        Return ch1
    End Function
    ''' <summary>
    ''' A single digit compares true. The empty string, and tokens from ConvertCharCode128 that
    ''' begin with "_", compare false.
    ''' </summary>
    Private Function IsNumber(ByVal ch As String) As Boolean
        Return ch >= "0" And ch <= "9"
    End Function
    ''' <summary>
    ''' Used for EAN128. It starts in set C, places the value-102 symbol right after the start, then
    ''' walks the value. It switches among sets A, B and C as the characters ahead require, and adds
    ''' every switch symbol to the weighted check sum.
    ''' </summary>
    Private Sub EncodeCode128Smart(ByVal g As Graphics)
        Dim code As String
        Dim patt_value As Integer
        Dim code_set As tCode128Type
        Dim bDone As Boolean
        Dim i As Integer
        Dim number As Integer = 0
        patt_value = 0
        ' A local, so that BarCode128Set keeps the caller's set for later Code 128 renders.
        Dim code128Type As tCode128Type = tCode128Type.code128C
        Dim m As Integer
        Dim code_128c As String
        Dim table() As String = barCode128TableA
        If code128Type = tCode128Type.code128B Then
            table = barCode128TableB
        End If
        ' Because the local set is C, number_char starts at 105 and only the Start C pattern is
        ' drawn.
        Dim number_char As Integer = 103

        If code128Type = tCode128Type.code128B Then
            table = barCode128TableB
            number_char = 104
        End If
        If code128Type = tCode128Type.code128C Then
            table = barCode128TableC
            number_char = 105
        End If

        If code128Type = tCode128Type.code128B Then
            DrawCode(g, "bwbwbw", "211214")
        End If
        If code128Type = tCode128Type.code128C Then
            DrawCode(g, "bwbwbw", "211232")
        End If
        If Not (code128Type = tCode128Type.code128B) And Not (code128Type = tCode128Type.code128C) Then
            DrawCode(g, "bwbwbw", "211412")
        End If

        ' code_set tracks the current set as the loop switches, and table is chosen again from it
        ' at the top of each pass.
        code_set = code128Type
        Dim number_char_pos As Integer = 1
        Dim number_mod As Integer

        For i = 0 To Len(bcode) - 1
            table = barCode128TableA
            If code_set = tCode128Type.code128B Then
                table = barCode128TableB
            End If
            If code_set = tCode128Type.code128C Then
                table = barCode128TableC
            End If
            code = SubStr(bcode, i, 1)
            ' Turns special characters into table tokens before lookup, so IsNumber is false for
            ' them.
            code = ConvertCharCode128(code)
            ' On the first pass only, the value-102 symbol is drawn at weight 1. Example: "12"
            ' gives 105 + 102 × 1 + 12 × 2 = 231, and 231 Mod 103 = 25.
            If i = 0 And number_char_pos = 1 Then
                number = FindItem(barCode128TableC, barCode128TableCLen, "_102")
                DrawCode(g, "bwbwbw", code128BarsTable(number))
                number_char = number_char + number * number_char_pos
                number_char_pos = number_char_pos + 1
            End If

            If code_set = tCode128Type.code128C Then
                bDone = False
                code_128c = code
                ' A pair needs a digit here and another digit after it. AndAlso stops the
                ' look-ahead on the last character.
                If i < Len(bcode) - 1 AndAlso (IsNumber(code_128c) And IsNumber(SubStr(bcode, i + 1, 1))) Then
                    code_128c = code_128c & SubStr(bcode, i + 1, 1)
                    number = FindItem(barCode128TableC, barCode128TableCLen, code_128c)
                    If number >= 0 Then
                        DrawCode(g, "bwbwbw", code128BarsTable(number))
                        number_char = number_char + number * number_char_pos
                    End If
                    bDone = True
                    i = i + 1
                End If

                ' A token such as "_102" is found in the set C table and drawn without leaving set
                ' C.
                If Not bDone And Not IsNumber(code_128c) Then
                    number = FindItem(barCode128TableC, barCode128TableCLen, code)
                    If number >= 0 Then
                        DrawCode(g, "bwbwbw", code128BarsTable(number))
                        number_char = number_char + number * number_char_pos
                        bDone = True
                    End If
                End If
                ' Handles a lone digit in set C: the last character, or a digit followed by a
                ' non-digit. It switches to B, or to A if a control character comes before the
                ' next lowercase letter. It then draws that switch and the digit, each at its own
                ' weight.
                If Not bDone And IsNumber(code_128c) Then
                    code_set = tCode128Type.code128B
                    If i < Len(bcode) - 1 AndAlso FindControlChar(bcode, i + 1) < FindLowercase(bcode, i + 1) Then
                        code_set = tCode128Type.code128A
                    End If

                    number = FindItem(barCode128TableC, barCode128TableCLen, "_100")
                    If code_set = tCode128Type.code128A Then
                        number = FindItem(barCode128TableC, barCode128TableCLen, "_101")
                    End If

                    number_char = number_char + number * number_char_pos
                    number_char_pos = number_char_pos + 1
                    DrawCode(g, "bwbwbw", code128BarsTable(number))
                    ' Digit 7 becomes "23", value 23, which is "7" in both set A and set B.
                    code = CStr(Val(code) + 16)
                    number = FindItem(barCode128TableC, barCode128TableCLen, code)
                    If number >= 0 Then
                        DrawCode(g, "bwbwbw", code128BarsTable(number))
                        number_char = number_char + number * number_char_pos
                    End If
                    bDone = True
                End If
                ' A non-digit in set C draws CODE B or CODE A for the next set, and stepping i back
                ' makes the same character be processed again in that set.
                If Not bDone And Not IsNumber(code_128c) Then
                    code_set = GetCode128CodeSet(bcode, i)
                    number = FindItem(barCode128TableC, barCode128TableCLen, "_100")
                    If code_set = tCode128Type.code128A Then number = FindItem(barCode128TableC, barCode128TableCLen, "_101")
                    DrawCode(g, "bwbwbw", code128BarsTable(number))
                    number_char = number_char + number * number_char_pos
                    i = i - 1
                End If
            ElseIf GetCode128CodeSet(bcode, i) = tCode128Type.code128C Then
                code_set = tCode128Type.code128C
                number = FindItem(barCode128TableB, barCode128TableBLen, "_99")
                DrawCode(g, "bwbwbw", code128BarsTable(number))
                number_char = number_char + number * number_char_pos
                i = i - 1
            Else
                ' The lookup length follows the current set. The branches below handle a character
                ' that exists only in the other of A and B.
                number_mod = barCode128TableALen
                If code_set = tCode128Type.code128B Then number_mod = barCode128TableBLen
                If code_set = tCode128Type.code128C Then number_mod = barCode128TableCLen
                number = FindItem(table, number_mod, code)
                ' A character found in B but not in A, while in set A: it draws SHIFT (value 98)
                ' when a control character comes before the next lowercase letter from here.
                ' Otherwise it draws CODE B and stays in B.
                If code_set = tCode128Type.code128A And number = -1 AndAlso FindItem(barCode128TableB, barCode128TableBLen, code) >= 0 Then
                    m = 0
                    If FindControlChar(bcode, i) < FindLowercase(bcode, i) Then
                        m = FindItem(table, number_mod, "_98") 'ShiftB
                    Else
                        m = FindItem(table, number_mod, "_100") 'StartB
                        code_set = tCode128Type.code128B
                    End If
                    DrawCode(g, "bwbwbw", code128BarsTable(m))
                    number_char = number_char + m * number_char_pos
                    number_char_pos = number_char_pos + 1
                    table = barCode128TableB
                    number_mod = barCode128TableBLen
                End If
                number = FindItem(table, number_mod, code)
                ' The mirror case, for a character found only in A while in set B: SHIFT when the
                ' next control character lies past the next lowercase letter, and otherwise CODE A
                ' with a switch to A.
                If code_set = tCode128Type.code128B And number = -1 AndAlso FindItem(barCode128TableA, barCode128TableALen, code) >= 0 Then
                    m = 0
                    If FindControlChar(bcode, i) > FindLowercase(bcode, i) Then
                        m = FindItem(table, number_mod, "_98") 'ShiftA
                    Else
                        m = FindItem(table, number_mod, "_101") 'StartA
                        code_set = tCode128Type.code128A
                    End If
                    DrawCode(g, "bwbwbw", code128BarsTable(m))
                    number_char = number_char + m * number_char_pos
                    number_char_pos = number_char_pos + 1
                    table = barCode128TableA
                    number_mod = barCode128TableALen
                End If
                ' Looks the character up in the possibly switched table. A character found in
                ' neither set draws nothing.
                number = FindItem(table, number_mod, code)
                If number >= 0 Then
                    DrawCode(g, "bwbwbw", code128BarsTable(number))
                    number_char = number_char + number * number_char_pos
                End If
            End If
            ' Every pass uses one weight. Passes that step i back still used it for the switch
            ' symbol they drew.
            number_char_pos = number_char_pos + 1
        Next
        If bCheckChar Then
            patt_value = number_char Mod 103
            DrawCode(g, "bwbwbw", code128BarsTable(patt_value))
        End If
        DrawCode(g, "bwbwbwb", "2331112") 'termination bar
    End Sub
    ''' <summary>
    ''' Works like EAN-13 without parity: four digits from table A, a centre guard, and four from
    ''' table C. A 7-digit value gets its check digit appended to Code, and fewer than 8 digits draw
    ''' nothing.
    ''' </summary>
    Private Sub EncodeEAN8(ByVal g As Graphics)
        Dim code As String
        Dim i As Integer
        Dim m As Integer = 0
        If Len(bcode) = 7 And bCheckChar Then
            bcode = bcode & checkFor25(bcode)
        End If
        If Len(bcode) < 8 Then Return
        DrawCodeGuard(g, "bwb", "nnn", 0)
        xGuardBarLeft = pX
        ' Left digits use table A and right digits use table C, the same widths with swapped
        ' colours.
        For i = 0 To 7
            code = SubStr(bcode, i, 1)
            m = -1
            If i <= 3 Then
                m = FindKey(eanTableA, eanTableALen, code)
                DrawCode(g, "wbwb", eanTableA(m * 2 + 1))
            Else
                m = FindKey(eanTableC, eanTableCLen, code)
                DrawCode(g, "bwbw", eanTableC(m * 2 + 1))
            End If
            If i = 3 Then
                xGuardBarRight = pX 'save position of second bar
                DrawCodeGuard(g, "wbwbw", "nnnnn", 0)
                yGuardBarLeft = pX 'save position of third bar
            End If
        Next
        yGuardBarRight = pX
        DrawCodeGuard(g, "bwb", "nnn", 0)
        rightMargin2 = pX
        ' Supplement digits start at Code's third character unless BarSupplement is set.
        If bSup2 Then
            EncodeSup2(g, SubStr(bcode, 2, 2))
        ElseIf bSup5 Then
            EncodeSup5(g, SubStr(bcode, 2, 5))
        End If
    End Sub
    ''' <summary>
    ''' Compresses a 12-digit value (digit 0, digits 1–5, digits 6–10, check digit 11) into six
    ''' digits. It then draws them with odd/even parity chosen by the check digit and the number
    ''' system, and has no centre guard.
    ''' </summary>
    Private Sub EncodeUpcE(ByVal g As Graphics)
        Dim code As String
        Dim checkDigit As Integer
        Dim upceCode As String
        Dim i As Integer
        Dim m As Integer = 0
        Dim table() As String
        checkDigit = 0
        upceCode = ""

        If Len(bcode) = 11 And bCheckChar Then
            bcode = bcode & checkFor25(bcode)
        End If
        ' Shorter values draw nothing and leave barCodeFinal empty, so paint prints Code instead.
        If Len(bcode) < 12 Then
            Return
        End If
        ' The check digit selects the row of the parity table.
        checkDigit = CInt(Val(SubStr(bcode, 11, 1)))
        ' The rules run in order, and a later match overwrites an earlier one. Example
        ' "012000003455": digits 3–5 are "000", giving "12" & "345" & "0" = "123450". Digits 4–5
        ' are "00" and digit 5 is "0", so no later rule changes the result.
        If SubStr(bcode, 3, 3) = "000" Or SubStr(bcode, 3, 3) = "100" Or SubStr(bcode, 3, 3) = "200" Then
            upceCode = SubStr(bcode, 1, 2) & SubStr(bcode, 8, 3) & SubStr(bcode, 3, 1)
        End If
        ' Digits 3–5 of the form "x00" with x from 3 to 9 keep digits 1–3, then digits 9–10, then
        ' 3.
        If SubStr(bcode, 3, 3) = "300" Or SubStr(bcode, 3, 3) = "400" Or SubStr(bcode, 3, 3) = "500" Or SubStr(bcode, 3, 3) = "600" Or _
                SubStr(bcode, 3, 3) = "700" Or SubStr(bcode, 3, 3) = "800" Or SubStr(bcode, 3, 3) = "900" Then
            upceCode = SubStr(bcode, 1, 3) & SubStr(bcode, 9, 2) & "3"
        End If
        ' Digits 4–5 ending in 0 after a non-zero digit keep digits 1–4, then digit 10, then 4.
        If SubStr(bcode, 4, 2) = "10" Or SubStr(bcode, 4, 2) = "20" Or SubStr(bcode, 4, 2) = "30" Or SubStr(bcode, 4, 2) = "40" Or _
                SubStr(bcode, 4, 2) = "50" Or SubStr(bcode, 4, 2) = "60" Or SubStr(bcode, 4, 2) = "70" Or SubStr(bcode, 4, 2) = "80" Or _
                SubStr(bcode, 4, 2) = "90" Then
            upceCode = SubStr(bcode, 1, 4) & SubStr(bcode, 10, 1) & "4"
        End If
        ' A non-zero digit 5 keeps digits 1–5 and digit 10.
        If SubStr(bcode, 5, 1) <> "0" Then
            upceCode = SubStr(bcode, 1, 5) & SubStr(bcode, 10, 1)
        End If
        ' These six digits are what paint prints between the guards.
        barCodeFinal = upceCode
        DrawCodeGuard(g, "bwb", "nnn", 0)
        xGuardBarLeft = pX

        ' Each "E" in the parity string picks eanSupTableB for that digit; any other letter picks
        ' eanSupTableA.
        Dim upcEParityStr As String = upceSystem0Table(checkDigit)
        If CDbl(sUPCESystem) = 1 Then upcEParityStr = upceSystem1Table(checkDigit)

        For i = 0 To Len(upceCode) - 1
            code = SubStr(upceCode, i, 1)
            m = -1
            table = eanSupTableA
            If SubStr(upcEParityStr, i, 1) = "E" Then table = eanSupTableB
            m = FindKey(table, eanSupTableBLen, code)
            DrawCode(g, "wbwb", table(m * 2 + 1))
        Next
        yGuardBarRight = pX
        ' The six-element end guard; yGuardBarRight, set just before it, marks the right end of
        ' the digits for the text.
        DrawCodeGuard(g, "wbwbwb", "nnnnnn", 0)
        rightMargin2 = pX
        ' Supplement digits are taken from the compressed code unless BarSupplement is set.
        If bSup2 Then
            EncodeSup2(g, SubStr(upceCode, 0, 2))
        ElseIf bSup5 Then
            EncodeSup5(g, SubStr(upceCode, 0, 5))
        End If
    End Sub
    ''' <summary>
    ''' Adds a 2-digit supplement after iSeparator pixels: a start guard, the first digit, a
    ''' separator and the second digit. The parity of each digit comes from the value Mod 4.
    ''' </summary>
    Private Sub EncodeSup2(ByVal g As Graphics, ByVal text As String)
        ' BarSupplement, when set, overrides the digits passed in.
        If Len(sSup) > 0 Then text = sSup
        ySupTop = barHeightX * (1 - iSupHeight)
        ' Recorded before the length check, so text of the wrong length is still printed even
        ' though no bars are drawn.
        If Len(sFoundSup) = 0 Then sFoundSup = text
        If Len(text) <> 2 Then Return
        pX = pX + iSeparator
        xSupLeft = pX
        Dim number As Integer = CInt(Val(text))
        ' Example: "34" Mod 4 = 2 gives "EO", so the first digit comes from table B and the second
        ' from table A.
        Dim parity As String = "OO"
        If number Mod 4 = 1 Then parity = "OE"
        If number Mod 4 = 2 Then parity = "EO"
        If number Mod 4 = 3 Then parity = "EE"
        ' The supplement's guard and digits go through DrawCodeGuard, so they also get
        ' BarExtraHeight.
        DrawCodeGuard(g, "bwb", "112", ySupTop)
        Dim m As Integer
        Dim table() As String = eanSupTableA
        If SubStr(parity, 0, 1) = "E" Then table = eanSupTableB
        m = FindKey(table, eanSupTableBLen, SubStr(text, 0, 1))
        DrawCodeGuard(g, "wbwb", table(m * 2 + 1), ySupTop)
        ' Separator between the two digits: a narrow space and a narrow bar.
        DrawCodeGuard(g, "wb", "11", ySupTop)
        table = eanSupTableA
        If SubStr(parity, 1, 1) = "E" Then table = eanSupTableB
        m = FindKey(table, eanSupTableBLen, SubStr(text, 1, 1))
        DrawCodeGuard(g, "wbwb", table(m * 2 + 1), ySupTop)
        xSupRight = pX
    End Sub
    ''' <summary>
    ''' Adds a 5-digit supplement whose parity row comes from a weighted digit sum. The digits are
    ''' separated the same way as in EncodeSup2.
    ''' </summary>
    Private Sub EncodeSup5(ByVal g As Graphics, ByVal text As String)
        If Len(sSup) > 0 Then text = sSup
        ySupTop = barHeightX * (1 - iSupHeight)
        If Len(sFoundSup) = 0 Then sFoundSup = text
        If Len(text) <> 5 Then Return
        Dim number, i, j As Integer
        Dim doOdd As Boolean = True
        Dim parity As String
        Dim m As Integer
        Dim table() As String
        Dim evens As Integer
        Dim odds As Integer = 0
        evens = 0
        number = 0
        ' From the right, the first, third and fifth digits get weight 3, and the second and
        ' fourth get weight 9. Example "12345": odds 5 + 3 + 1 = 9, evens 4 + 2 = 6, and 27 + 54 =
        ' 81.
        For i = Len(text) - 1 To 0 Step -1
            If doOdd Then
                odds = odds + Val(SubStr(text, i, 1))
            Else
                evens = evens + Val(SubStr(text, i, 1))
            End If
            doOdd = Not doOdd
        Next
        evens = odds * 3 + evens * 9
        Dim sTotal As String = "" & evens
        ' The last decimal digit of the total selects the row of sup5ParityTable; 81 gives row 1.
        number = CInt(Val(SubStr(sTotal, Len(sTotal) - 1, 1)))
        parity = sup5ParityTable(number)
        pX = pX + iSeparator
        xSupLeft = pX
        DrawCodeGuard(g, "bwb", "112", ySupTop)
        For j = 0 To 4
            table = eanSupTableA
            If SubStr(parity, j, 1) = "E" Then table = eanSupTableB
            m = FindKey(table, eanSupTableBLen, SubStr(text, j, 1))
            DrawCodeGuard(g, "wbwb", table(m * 2 + 1), ySupTop)
            ' The separator pair goes between digits but not after the last one.
            If j < 4 Then DrawCodeGuard(g, "wb", "11", ySupTop)
        Next
        xSupRight = pX
    End Sub
    ''' <summary>
    ''' Draws each digit's five widths plus a narrow space as three bars and three spaces, between
    ''' identical start and stop patterns. This type has no check digit.
    ''' </summary>
    Private Sub EncodeMat25(ByVal g As Graphics)
        Dim code As String
        Dim i As Integer
        Dim m As Integer = 0
        DrawCode(g, "bwbwbw", "wnnnnn")
        For i = 0 To Len(bcode) - 1
            code = SubStr(bcode, i, 1)
            m = FindKey(bar25Table, bar25TableLen, code)
            If m >= 0 Then
                ' The appended "n" completes the six elements that "bwbwbw" expects.
                DrawCode(g, "bwbwbw", bar25Table(m * 2 + 1) & "n")
            End If
        Next
        DrawCode(g, "bwbwbw", "wnnnnn")
    End Sub
    ''' <summary>
    ''' Draws Code 39 between "*" start and stop characters, with a gap of Isize × Xsize pixels (at
    ''' least 1) after every character. The check character is the sum of table indices Mod 43; for
    ''' "123456789012" the sum is 48, giving index 5, which is "5".
    ''' </summary>
    Private Sub EncodeBar39(ByVal g As Graphics)
        Dim code As String
        Dim i, gap As Integer
        Dim m As Integer = 0
        Dim total As Integer = 0
        DrawCode(g, "bwbwbwbwb", bar39Table(FindKey(bar39Table, bar39TableLen, "*") * 2 + 1))
        gap = Isize_def * Xsize_def
        If gap = 0 Then gap = 1
        pX = pX + gap
        For i = 0 To Len(bcode) - 1
            code = SubStr(bcode, i, 1)
            m = FindKey(bar39Table, bar39TableLen, code)
            ' Characters not in the table, such as lowercase letters, are skipped and not counted.
            If m > -1 Then
                total = total + m
                DrawCode(g, "bwbwbwbwb", bar39Table(m * 2 + 1))
                pX = pX + gap
            End If
        Next
        If bCheckChar Then
            m = total Mod 43
            DrawCode(g, "bwbwbwbwb", bar39Table(m * 2 + 1))
            pX = pX + gap
            barCodeFinal = bcode & bar39Table(m * 2)
        End If
        DrawCode(g, "bwbwbwbwb", bar39Table(FindKey(bar39Table, bar39TableLen, "*") * 2 + 1))
    End Sub
    ''' <summary>
    ''' Code 11 with up to two Mod 11 check characters. Index 10 is "-", so a check value of 10 is
    ''' drawn and printed as "-". Each pattern gets a trailing narrow space.
    ''' </summary>
    Private Sub EncodeBarcode11(ByVal g As Graphics)
        Dim code As String
        Dim check1, check2, i As Integer
        Dim m As Integer = 0
        Dim total As Integer = 0
        DrawCode(g, "bwbwbw", "nnwwnn")
        Dim weight As Integer = 1
        total = 0
        ' Weights run 1 to 10 from the right, then cycle. Example "123": 3 × 1 + 2 × 2 + 1 × 3 =
        ' 10, so the first check is "-".
        For i = Len(bcode) - 1 To 0 Step -1
            total = total + FindKey(code11Table, code11TableLen, SubStr(bcode, i, 1)) * weight
            weight = weight + 1
            If weight = 11 Then weight = 1
        Next i
        check1 = total Mod 11
        ' The second sum starts with the first check value at weight 1, then weights the
        ' characters from 2, wrapping to 1 after 9. For "123": 10 + 6 + 6 + 4 = 26, and 26 Mod 11
        ' = 4.
        weight = 2
        total = check1
        For i = Len(bcode) - 1 To 0 Step -1
            total = total + FindKey(code11Table, code11TableLen, SubStr(bcode, i, 1)) * weight
            weight = weight + 1
            If weight = 10 Then weight = 1
        Next i
        check2 = total Mod 11
        For i = 0 To Len(bcode) - 1
            code = SubStr(bcode, i, 1)
            m = FindKey(code11Table, code11TableLen, code)
            If m > -1 Then
                DrawCode(g, "bwbwbw", code11Table(m * 2 + 1) & "n")
            End If
        Next
        If bCheckChar Then
            DrawCode(g, "bwbwbw", code11Table(check1 * 2 + 1) & "n")
            barCodeFinal = bcode & code11Table(check1 * 2)
            If Len(bcode) > 10 Then ' checksums are mandatory beyond 10 digits...
                DrawCode(g, "bwbwbw", code11Table(check2 * 2 + 1) & "n")
                barCodeFinal = barCodeFinal & code11Table(check2 * 2)
            End If
        End If
        DrawCode(g, "bwbwb", "nnwwn")
    End Sub
    ''' <summary>
    ''' Codabar between the configured start and stop characters. Every pattern except the stop gets
    ''' a trailing narrow space, and the check sum includes the start and stop indices.
    ''' </summary>
    Private Sub EncodeCoda(ByVal g As Graphics)
        Dim code As String
        Dim check, i As Integer
        Dim m As Integer = 0
        Dim total As Integer = 0
        DrawCode(g, "bwbwbwbw", codeBarTable(FindKey(codeBarTable, codeBarTableLen, sCODABARStart) * 2 + 1) & "n")
        total = FindKey(codeBarTable, codeBarTableLen, sCODABARStart) + FindKey(codeBarTable, codeBarTableLen, sCODABARStop)
        For i = Len(bcode) - 1 To 0 Step -1
            total = total + FindKey(codeBarTable, codeBarTableLen, SubStr(bcode, i, 1))
        Next i
        ' Example: start A (16), stop B (17) and "1" (1) sum to 34, 34 Mod 16 = 2, so the check is
        ' 16 − 2 = 14, the "." entry.
        check = total Mod 16
        If check <> 0 Then check = 16 - check
        For i = 0 To Len(bcode) - 1
            code = SubStr(bcode, i, 1)
            m = FindKey(codeBarTable, codeBarTableLen, code)
            If m > -1 Then
                DrawCode(g, "bwbwbwbw", codeBarTable(m * 2 + 1) & "n")
            End If
        Next
        If bCheckChar Then
            barCodeFinal = bcode & codeBarTable(check * 2)
            DrawCode(g, "bwbwbwbw", codeBarTable(check * 2 + 1) & "n")
        End If
        DrawCode(g, "bwbwbwb", codeBarTable(FindKey(codeBarTable, codeBarTableLen, sCODABARStop) * 2 + 1))
    End Sub
    ''' <summary>
    ''' MSI with a Mod 10 check. Alternate digits from the right are joined into a number and
    ''' doubled, and the digits of the product are added to the remaining digits.
    ''' </summary>
    Private Sub EncodeMSI(ByVal g As Graphics)
        Dim code As String
        Dim check1, i As Integer
        Dim toAdd As Boolean
        Dim numberStr As String
        Dim a As Integer = 0
        Dim number As Integer = 0
        ' Start element: a wide bar and a narrow space. The stop is narrow, wide, narrow.
        DrawCode(g, "bw", "wn")
        number = 0
        numberStr = ""
        toAdd = True
        ' Example "1234": 4 and 2 form "24", and 3 + 1 = 4 goes to number. 24 × 2 = 48 adds 8 + 4,
        ' for a total of 16, so the check is 10 − 6 = 4.
        For i = Len(bcode) - 1 To 0 Step -1
            If Not toAdd Then number = number + Asc(FindKey(msiTable, msiTableLen, SubStr(bcode, i, 1))) - 48
            If toAdd Then numberStr = FindKey(msiTable, msiTableLen, SubStr(bcode, i, 1)) & numberStr
            toAdd = Not toAdd
        Next i
        numberStr = "" & Val(numberStr) * 2
        For i = Len(numberStr) - 1 To 0 Step -1
            number = number + Asc(FindKey(msiTable, msiTableLen, SubStr(numberStr, i, 1))) - 48
        Next
        check1 = number Mod 10
        If check1 <> 0 Then check1 = 10 - check1 ' calculate checksum
        For i = 0 To Len(bcode) - 1
            code = SubStr(bcode, i, 1)
            a = FindKey(msiTable, msiTableLen, code)
            If a > -1 Then
                DrawCode(g, "bwbwbwbw", msiTable(a * 2 + 1))
            End If
        Next
        If bCheckChar Then
            DrawCode(g, "bwbwbwbw", msiTable(check1 * 2 + 1))
            barCodeFinal = bcode & msiTable(check1 * 2)
        End If
        DrawCode(g, "bwb", "nwn")
    End Sub
    ''' <summary>
    ''' Maps each character below 128 through bar39ExtTable to one or two Code 39 characters and
    ''' draws those. The Mod 43 check counts every Code 39 character drawn, and characters 128 and
    ''' above are skipped.
    ''' </summary>
    Private Sub EncodeCode39Ext(ByVal g As Graphics)
        Dim c As Integer
        Dim ch1, pattern As String
        Dim i, gap, j As Integer
        Dim m As Integer = 0
        Dim total As Integer = 0
        DrawCode(g, "bwbwbwbwb", bar39Table(FindKey(bar39Table, bar39TableLen, "*") * 2 + 1))
        gap = Isize_def * Xsize_def
        If gap = 0 Then gap = 1
        pX = pX + gap
        For i = 0 To Len(bcode) - 1
            c = Asc(SubStr(bcode, i, 1))
            If c < 128 Then
                ' Indexed directly by character code, so entry c is the replacement for Chr(c).
                pattern = bar39ExtTable(c)
                For j = 0 To Len(pattern) - 1
                    ch1 = SubStr(pattern, j, 1)
                    m = FindKey(bar39Table, bar39TableLen, ch1)
                    If m > -1 Then
                        total = total + m
                        DrawCode(g, "bwbwbwbwb", bar39Table(m * 2 + 1))
                        pX = pX + gap
                    End If
                Next
            End If
        Next
        If bCheckChar Then
            m = total Mod 43
            DrawCode(g, "bwbwbwbwb", bar39Table(m * 2 + 1))
            pX = pX + gap
            barCodeFinal = bcode & bar39Table(m * 2)
        End If
        DrawCode(g, "bwbwbwbwb", bar39Table(FindKey(bar39Table, bar39TableLen, "*") * 2 + 1))
    End Sub
    ''' <summary>
    ''' Code 93 with patterns of 1 to 4 modules per element and two Mod 47 checks. Example "A"
    ''' (index 10): the first check is 10, and the second is 10 + 10 × 2 = 30, the "U" entry.
    ''' </summary>
    Private Sub EncodeCode93(ByVal g As Graphics)
        Dim code As String
        Dim checksum, checksum2, i As Integer
        Dim barCode As Integer = 0
        Dim total As Integer = 0
        DrawCode(g, "bwbwbw", "111141")
        Dim number As Integer
        For i = 0 To Len(bcode)
            code = SubStr(bcode, i, 1)
            barCode = FindKey(code93Table, code93TableLen, code)
            If barCode > -1 Then
                total = total + barCode
                DrawCode(g, "bwbwbw", code93Table(barCode * 2 + 1))
            End If
        Next i
        ' Weights run 1 to 20 from the right, then cycle.
        number = 1
        total = 0
        For i = Len(bcode) - 1 To 0 Step -1
            total = total + FindKey(code93Table, code93TableLen, SubStr(bcode, i, 1)) * number
            number = number + 1
            If number = 21 Then number = 1
        Next i
        checksum = total Mod 47
        ' The second check counts the first one at weight 1, then weights characters from 2,
        ' wrapping to 1 after 15.
        number = 2
        total = checksum
        For i = Len(bcode) - 1 To 0 Step -1
            total = total + FindKey(code93Table, code93TableLen, SubStr(bcode, i, 1)) * number
            number = number + 1
            If number = 16 Then number = 1
        Next i
        checksum2 = total Mod 47
        If bCheckChar Then
            DrawCode(g, "bwbwbw", code93Table(checksum * 2 + 1))
            DrawCode(g, "bwbwbw", code93Table(checksum2 * 2 + 1))
            ' Only the first character of each check key is printed, so a shift key shows as "_".
            barCodeFinal = bcode & SubStr(code93Table(checksum * 2), 0, 1) & SubStr(code93Table(checksum2 * 2), 0, 1)
        End If
        DrawCode(g, "bwbwbwb", "1111411") 'termination bar
    End Sub
    ''' <summary>
    ''' Works like Code 93, but each character below 128 maps through code93ExtTable either to
    ''' itself or to a "_n" shift key plus a character. Both parts are drawn, and both are weighted
    ''' in the checks.
    ''' </summary>
    Private Sub EncodeCode93Ext(ByVal g As Graphics)
        Dim c As Byte
        Dim code As String
        Dim checksum, checksum2 As Integer
        Dim ext As String
        Dim i As Integer
        Dim m As Integer = 0
        Dim total As Integer = 0
        DrawCode(g, "bwbwbw", "111141")
        Dim number As Integer
        For i = 0 To Len(bcode) - 1
            c = Asc(SubStr(bcode, i, 1))
            If c < 128 Then
                ext = code93ExtTable(c)
                ' A three-character entry is a two-character shift key such as "_4" followed by
                ' the character it shifts.
                If Len(ext) = 3 Then
                    code = SubStr(ext, 0, 1) + SubStr(ext, 1, 1)
                    m = FindKey(code93Table, code93TableLen, code)
                    DrawCode(g, "bwbwbw", code93Table(m * 2 + 1))
                    code = SubStr(ext, 2, 1)
                Else
                    code = SubStr(ext, 0, 1)
                End If
                m = FindKey(code93Table, code93TableLen, code)
                total = total + m
                DrawCode(g, "bwbwbw", code93Table(m * 2 + 1))
            End If
        Next
        number = 1
        total = 0
        For i = Len(bcode) - 1 To 0 Step -1
            c = Asc(SubStr(bcode, i, 1))
            If c < 128 Then
                ext = code93ExtTable(c)
                If Len(ext) = 3 Then
                    code = SubStr(ext, 0, 1) + SubStr(ext, 1, 1)
                    m = FindKey(code93Table, code93TableLen, code)
                    ' Working from the right, the shifted character gets the current weight, and
                    ' its shift key, which is drawn before it, gets the next weight. The weight
                    ' then advances twice.
                    total = total + m * (number + 1)
                    code = SubStr(ext, 2, 1)
                    m = FindKey(code93Table, code93TableLen, code)
                    total = total + m * number
                    number = number + 1
                    If number = 21 Then number = 1
                    number = number + 1
                    If number = 21 Then number = 1
                Else
                    code = SubStr(ext, 0, 1)
                    m = FindKey(code93Table, code93TableLen, code)
                    total = total + m * number
                    number = number + 1
                    If number = 21 Then number = 1
                End If
            End If
        Next
        checksum = total Mod 47
        number = 2
        total = checksum
        For i = Len(bcode) - 1 To 0 Step -1
            c = Asc(SubStr(bcode, i, 1))
            If c < 128 Then
                ext = code93ExtTable(c)
                If Len(ext) = 3 Then
                    code = SubStr(ext, 0, 1) + SubStr(ext, 1, 1)
                    m = FindKey(code93Table, code93TableLen, code)
                    total = total + m * (number + 1)
                    code = SubStr(ext, 2, 1)
                    m = FindKey(code93Table, code93TableLen, code)
                    total = total + m * number
                    number = number + 1
                    If number = 16 Then number = 1
                    number = number + 1
                    If number = 16 Then number = 1
                Else
                    code = SubStr(ext, 0, 1)
                    m = FindKey(code93Table, code93TableLen, code)
                    total = total + m * number
                    number = number + 1
                    If number = 16 Then number = 1
                End If
            End If
        Next
        checksum2 = total Mod 47
        If bCheckChar Then
            DrawCode(g, "bwbwbw", code93Table(checksum * 2 + 1))
            DrawCode(g, "bwbwbw", code93Table(checksum2 * 2 + 1))
            barCodeFinal = bcode & SubStr(code93Table(checksum * 2), 0, 1) & SubStr(code93Table(checksum2 * 2), 0, 1)
        End If
        DrawCode(g, "bwbwbwb", "1111411") 'termination bar
    End Sub
    ''' <summary>
    ''' Draws at the current bar top pY.
    ''' </summary>
    Private Sub DrawCode(ByVal g As Graphics, ByVal binary As String, ByVal pattern As String)
        DrawCode(g, binary, pattern, pY)
    End Sub
    ''' <summary>
    ''' Walks binary and pattern in step. binary gives the colour of each element ("b" is a bar,
    ''' anything else a space), and pattern gives its width: "n" or "1" narrow, "w" wide, and "2" to
    ''' "4" that many narrow widths. Example: "bwb" with "wnn", Xsize 1 and Nsize 2, draws a 2-pixel
    ''' bar, a 1-pixel space and a 1-pixel bar, moving the cursor by 4. An unlisted width character
    ''' draws nothing and does not move the cursor.
    ''' </summary>
    Private Sub DrawCode(ByVal g As Graphics, ByVal binary As String, ByVal pattern As String, ByVal bar_H As Integer)
        Dim i As Integer
        Dim b As String
        Dim p As String
        For i = 0 To Len(binary) - 1
            b = SubStr(binary, i, 1)
            p = SubStr(pattern, i, 1)
            If p = "n" Then
                DrawOneBar(g, narrowBar, b = "b", bar_H)
            End If

            If p = "w" Then
                DrawOneBar(g, wideBar, b = "b", bar_H)
            End If

            If p = "1" Then
                DrawOneBar(g, narrowBar, b = "b", bar_H)
            End If

            If p = "2" Then
                DrawOneBar(g, narrowBar * 2, b = "b", bar_H)
            End If

            If p = "3" Then
                DrawOneBar(g, narrowBar * 3, b = "b", bar_H)
            End If

            If p = "4" Then
                DrawOneBar(g, narrowBar * 4, b = "b", bar_H)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Zero-based wrapper over Mid. Past the end, Mid returns a shorter or empty string, which the
    ''' table lookups treat as not found.
    ''' </summary>
    Private Function SubStr(ByVal text As String, ByVal start As Integer, ByVal length As Integer) As String
        Return Mid(text, start + 1, length)
    End Function
    ''' <summary>
    ''' Draws with iCurExtraHeight set to BarExtraHeight so the elements extend below the digits,
    ''' then resets it to zero so later elements have normal height.
    ''' </summary>
    Private Sub DrawCodeGuard(ByVal g As Graphics, ByVal binary As String, ByVal pattern As String, ByVal offset As Integer)
        iCurExtraHeight = xGuardBarHeight
        DrawCode(g, binary, pattern, pY)
        iCurExtraHeight = 0
    End Sub
    'This function computes the maximum width of the bar code
    Private Sub setWidths()
        Dim c As Integer
        Dim iLenCode As Int32 = Len(bcode)

        ' Assigned on every paint, so changes to Xsize and Nsize take effect at the next paint.
        narrowBar = Xsize_def
        wideBar = Xsize_def * Nsize_def

        ' Each type estimates the symbol width in pixels, counting check characters and padding.
        ' The estimate only feeds the derived height.
        If BarType = tbarType.INTERLEAVED25 Then
            If iLenCode Mod 2 = 0 And bCheckChar Then iLenCode = iLenCode + 1 'add leading 0
            If iLenCode Mod 2 = 1 And Not bCheckChar Then iLenCode = iLenCode + 1 'add leading 0
            If bCheckChar Then iLenCode = iLenCode + 1
            ' Example: "1234" with a check digit becomes 6 digits, and 6 / 2 × 7 + 7 = 28 pixels
            ' at Xsize 1 and Nsize 2.
            iMaxWidth = CInt(iLenCode / 2 * (3 + 2 * Nsize_def) * Xsize_def + 7 * Xsize_def)
        End If
        If BarType = tbarType.UPCA Then
            If bCheckChar Then iLenCode = iLenCode + 1
            iMaxWidth = iLenCode * 7 * Xsize_def + 11 * Xsize_def
        End If
        If BarType = tbarType.EAN13 Then
            iMaxWidth = iLenCode * 7 * Xsize_def + 11 * Xsize_def
        End If
        If BarType = tbarType.EAN8 Then
            iMaxWidth = iLenCode * 7 * Xsize_def + 11 * Xsize_def
        End If
        If BarType = tbarType.CODE128 Then
            If bCheckChar Then iLenCode = iLenCode + 1
            If code128Type = tCode128Type.code128C Then
                ' Set C counts 11 modules per digit; the other sets count 5.5 per character.
                iMaxWidth = (11 * iLenCode + 35) * Xsize_def
            Else
                iMaxWidth = CInt((5.5 * iLenCode + 35) * Xsize_def)
            End If
        End If
        If BarType = tbarType.EAN128 Then
            If bCheckChar Then iLenCode = iLenCode + 1
            iMaxWidth = (11 * iLenCode + 35) * Xsize_def
        End If
        If BarType = tbarType.UPCE Then
            iMaxWidth = 6 * 7 * Xsize_def + 9 * Xsize_def
        End If
        If BarType = tbarType.IND25 Then
            If bCheckChar Then iLenCode = iLenCode + 1
            iMaxWidth = iLenCode * (3 + 2 * Nsize_def) * Xsize_def + 7 * Xsize_def
        End If
        If BarType = tbarType.MAT25 Then
            If bCheckChar Then iLenCode = iLenCode + 1
            iMaxWidth = iLenCode * (3 + 2 * Nsize_def) * Xsize_def + 7 * Xsize_def
        End If
        If BarType = tbarType.MSI Then
            If bCheckChar Then iLenCode = iLenCode + 1
            iMaxWidth = iLenCode * (4 + 4 * Nsize_def) * Xsize_def + (1 + Nsize_def) * Xsize_def + (2 + Nsize_def) * Xsize_def
        End If
        If BarType = tbarType.CODABAR Then
            If bCheckChar Then iLenCode = iLenCode + 1
            iMaxWidth = (iLenCode + 2) * (4 + 3 * Nsize_def) * Xsize_def
        End If
        If BarType = tbarType.CODE11 Then
            If bCheckChar Or Len(bcode) > 10 Then iLenCode = iLenCode + 1
            iMaxWidth = (iLenCode + 2 + 1) * (3 + 2 * Nsize_def) * Xsize_def
        End If
        If BarType = tbarType.POSTNET Then
            If bCheckChar Then iLenCode = iLenCode + 1
            ' The Postnet estimate is fixed at 10 × Xsize, whatever the length.
            iMaxWidth = Xsize_def * 10
        End If
        If BarType = tbarType.BAR39 Then
            If bCheckChar Then iLenCode = iLenCode + 1
            ' Example: the default "123456789012" with a check character gives 15 × 12 + 14 × 1 =
            ' 194 pixels.
            iMaxWidth = (iLenCode + 2) * (3 * Nsize_def + 6) * Xsize_def + (iLenCode + 1) * Isize_def * Xsize_def
        End If
        Dim string_pattern As String
        Dim i As Integer
        If BarType = tbarType.BAR39EXT Then
            iLenCode = 0
            If bCheckChar Then iLenCode = iLenCode + 1
            For i = 0 To Len(bcode) - 1
                c = Asc(SubStr(bcode, i, 1))
                If c < 128 Then
                    string_pattern = bar39ExtTable(c)
                    iLenCode = iLenCode + Len(string_pattern)
                End If
            Next
            iMaxWidth = (iLenCode + 2) * (3 * Nsize_def + 6) * Xsize_def + (iLenCode + 1) * Isize_def * Xsize_def
        End If
        ' Uses bar39ExtTable to count one character for plain entries and two for two-character
        ' entries.
        If BarType = tbarType.CODE93 Or BarType = tbarType.CODE93EXT Then
            iLenCode = 0
            If bCheckChar Then iLenCode = iLenCode + 1
            For i = 0 To Len(bcode) - 1
                c = Asc(SubStr(bcode, i, 1))
                If c < 128 Then
                    string_pattern = bar39ExtTable(c)
                    If Len(string_pattern) = 1 Then
                        iLenCode = iLenCode + 1
                    Else
                        iLenCode = iLenCode + 2
                    End If
                End If
            Next
            iMaxWidth = (iLenCode + 2) * (9 * Xsize_def) + (iLenCode + 1) * Isize_def * Xsize_def
        End If
        ' Example: 194 × 0.45 = 87.3, so the bars are 87 pixels tall when BarHeight is 0.
        If iBarHeight = 0 Then
            barHeightX = CInt(iMaxWidth * Hsize_def)
        Else
            barHeightX = iBarHeight
        End If
    End Sub
    ''' <summary>
    ''' Paints the whole symbol and its text onto g. The width estimate and height come first, then
    ''' one encoder, then a text layout chosen by type; each EAN or UPC layout exits early once
    ''' drawn.
    ''' </summary>
    Public Sub paintBarcode(ByVal g As Graphics)
        Dim r As Object
        Dim drawBrush As New System.Drawing.SolidBrush(textColor)

        bCreateImg = False

        ' Clears the whole canvas, so margins and gaps show the background colour.
        g.Clear(barbgcolor) 'draw background color...

        ' Cleared so that encoders which set no display string fall back to Code below, and the
        ' supplement text comes from this paint's Code or BarSupplement.
        barCodeFinal = ""
        sFoundSup = ""
        Me.setWidths()

        ' Encoders draw from these positions and move pX as they go.
        pX = leftMargin 'keep left margin reference..
        pY = topMargin 'keep top margin reference...
        Dim pt1 As System.Drawing.PointF
        rightMargin2 = 0

        If BarType = tbarType.CODE11 Then EncodeBarcode11(g)
        If BarType = tbarType.MSI Then EncodeMSI(g)
        If BarType = tbarType.CODABAR Then EncodeCoda(g)
        If BarType = tbarType.BAR39 Then EncodeBar39(g)
        If BarType = tbarType.BAR39EXT Then EncodeCode39Ext(g)
        If BarType = tbarType.INTERLEAVED25 Then EncodeInter25(g)
        If BarType = tbarType.CODE93 Then EncodeCode93(g)
        If BarType = tbarType.EAN8 Then EncodeEAN8(g)
        If BarType = tbarType.EAN13 Then EncodeEAN13(g)
        If BarType = tbarType.UPCA Then EncodeUpcA(g)
        If BarType = tbarType.UPCE Then EncodeUpcE(g)
        If BarType = tbarType.CODE128 Then EncodeCode128(g)
        If BarType = tbarType.EAN128 Then EncodeCode128Smart(g)
        If BarType = tbarType.CODE93EXT Then EncodeCode93Ext(g)
        If BarType = tbarType.IND25 Then EncodeInd25(g)
        If BarType = tbarType.MAT25 Then EncodeMat25(g)
        If BarType = tbarType.POSTNET Then EncodePostnetCode(g)
        ' Covers encoders that do not record the end of their symbol.
        If rightMargin2 = 0 Then rightMargin2 = pX
        If Len(barCodeFinal) = 0 Then barCodeFinal = bcode

        ' From here on, pY is the bottom edge of the bars.
        pY = barHeightX + topMargin

        ' Draws a red "Demo" label on a white box at mid-height of the bars. During saveToFile,
        ' bIsForFile is True, so images made by Render always carry it; a direct paint shows it
        ' when Rnd returns more than 0.5.
        r = Rnd()
        Dim iCharWidth As Long
        Dim iTextHeight As Long
        Dim myX As Integer
        Dim myX3 As Integer
        If bIsForFile Or r > 0.5 Then
            Dim myfont As New Font(New System.Drawing.FontFamily("Arial"), 10)
            g.FillRectangle(New System.Drawing.SolidBrush(System.Drawing.Color.White), New Rectangle(leftMargin, CInt(topMargin + barHeightX / 2), CInt(g.MeasureString("Demo", myfont).Width), CInt(g.MeasureString("Demo", myfont).Height)))
            pt1 = New System.Drawing.PointF(leftMargin, topMargin + barHeightX / 2)
            g.DrawString("Demo", myfont, New SolidBrush(Color.Red), pt1)
        End If
        If bShowText Then
            ' One "X" is measured as the per-character width used for centring supplement and
            ' Postnet text.
            iTextHeight = CLng(g.MeasureString("X", textFont).Height)
            On Error Resume Next
            iCharWidth = CLng(g.MeasureString("X", textFont).Width)
            On Error GoTo 0
            ' Falls back to the text height when the width measures 0.
            If iCharWidth = 0 Then iCharWidth = iTextHeight
            ' Centres the supplement digits between xSupLeft and xSupRight, just above the
            ' supplement top.
            If bSup2 Or bSup5 Then
                If BarType = tbarType.EAN8 Or BarType = tbarType.UPCA Or BarType = tbarType.UPCE Or BarType = tbarType.EAN13 Then
                    myX = CInt((xSupRight - xSupLeft - Len(sFoundSup) * iCharWidth) / 2)
                    If myX < 0 Then myX = 0
                    pt1 = New System.Drawing.PointF(xSupLeft + myX, topMargin + ySupTop - 2)
                    g.DrawString(sFoundSup, textFont, drawBrush, pt1)
                End If
            End If
            ' Postnet text goes below the tall bars, centred by character count rather than by
            ' measured width.
            If BarType = tbarType.POSTNET Then
                myX3 = CInt((rightMargin2 - leftMargin - Len(barCodeFinal) * iCharWidth) / 2)
                If myX3 < 0 Then myX3 = 0
                pt1 = New System.Drawing.PointF(leftMargin + myX3, xPostnetTall + iTextHeight + 1 + topMargin)
                g.DrawString(barCodeFinal, textFont, drawBrush, pt1)
                pY = CInt(BarHeight + iTextHeight + 1 + topMargin)
                Exit Sub
            End If

            Dim guardBarWidth As Single

            ' Splits the EAN-13 text: the first digit left of the start guard, digits 2–7 centred
            ' between xGuardBarLeft and xGuardBarRight, and digits 8–13 centred between
            ' yGuardBarLeft and yGuardBarRight.
            If BarType = tbarType.EAN13 And bDrawGuardBars And Len(barCodeFinal) * iCharWidth >= 13 Then
                myX = 0
                pt1 = New System.Drawing.PointF(leftMargin - iCharWidth - 2, barHeightX + 4 + topMargin)
                g.DrawString(SubStr(barCodeFinal, 0, 1), textFont, drawBrush, pt1)
                guardBarWidth = xGuardBarRight - xGuardBarLeft
                myX = CInt((guardBarWidth - g.MeasureString(SubStr(barCodeFinal, 1, 6), textFont).Width) / 2)
                If myX < 0 Then myX = 0
                pt1 = New System.Drawing.PointF(xGuardBarLeft + myX, barHeightX + 4 + topMargin)
                g.DrawString(SubStr(barCodeFinal, 1, 6), textFont, drawBrush, pt1)
                guardBarWidth = yGuardBarRight - yGuardBarLeft
                myX = CInt((guardBarWidth - g.MeasureString(SubStr(barCodeFinal, 7, 6), textFont).Width) / 2)
                If myX < 0 Then myX = 0
                pt1 = New System.Drawing.PointF(yGuardBarLeft + myX, barHeightX + 4 + topMargin)
                g.DrawString(SubStr(barCodeFinal, 7, 6), textFont, drawBrush, pt1)
                pY = CInt(barHeightX + iTextHeight + 1 + topMargin)
                Exit Sub
            End If

            ' UPC-A text: the first digit left of the symbol, digits 2–6 and 7–11 centred in the
            ' two halves, and the check digit just right of rightMargin2.
            If BarType = tbarType.UPCA And bDrawGuardBars And Len(barCodeFinal) >= 12 Then
                myX = 0
                pt1 = New System.Drawing.PointF(leftMargin - iCharWidth, barHeightX + 4 + topMargin)
                g.DrawString(SubStr(barCodeFinal, 0, 1), textFont, drawBrush, pt1)
                guardBarWidth = xGuardBarRight - xGuardBarLeft
                myX = CInt((guardBarWidth - g.MeasureString(SubStr(barCodeFinal, 1, 5), textFont).Width) / 2)
                If myX < 0 Then myX = 0
                pt1 = New System.Drawing.PointF(xGuardBarLeft + myX, barHeightX + 4 + topMargin)
                g.DrawString(SubStr(barCodeFinal, 1, 5), textFont, drawBrush, pt1)

                guardBarWidth = yGuardBarRight - yGuardBarLeft
                myX = CInt((guardBarWidth - g.MeasureString(SubStr(barCodeFinal, 6, 5), textFont).Width) / 2)
                If myX < 0 Then myX = 0
                pt1 = New System.Drawing.PointF(yGuardBarLeft + myX, barHeightX + 4 + topMargin)
                g.DrawString(SubStr(barCodeFinal, 6, 5), textFont, drawBrush, pt1)
                pt1 = New System.Drawing.PointF(rightMargin2 + 3, barHeightX + 4 + topMargin)
                g.DrawString(SubStr(barCodeFinal, 11, 2), textFont, drawBrush, pt1)
                pY = CInt(barHeightX + iTextHeight + 1 + topMargin)
                Exit Sub
            End If

            ' EAN-8 text: four digits centred in each half.
            If BarType = tbarType.EAN8 And bDrawGuardBars And Len(barCodeFinal) >= 8 Then
                myX = 0
                guardBarWidth = xGuardBarRight - xGuardBarLeft
                myX = CInt((guardBarWidth - g.MeasureString(SubStr(barCodeFinal, 0, 4), textFont).Width) / 2)
                If myX < 0 Then myX = 0
                pt1 = New System.Drawing.PointF(xGuardBarLeft + myX, barHeightX + 4 + topMargin)
                g.DrawString(SubStr(bcode, 0, 4), textFont, drawBrush, pt1)

                guardBarWidth = yGuardBarRight - yGuardBarLeft
                myX = CInt((guardBarWidth - g.MeasureString(SubStr(barCodeFinal, 4, 4), textFont).Width) / 2)
                If myX < 0 Then myX = 0
                pt1 = New System.Drawing.PointF(yGuardBarLeft + myX, barHeightX + 4 + topMargin)
                g.DrawString(SubStr(bcode, 4, 4), textFont, drawBrush, pt1)
                pY = CInt(barHeightX + iTextHeight + 1 + topMargin)
                Exit Sub
            End If

            ' UPC-E text: the number-system digit from Code to the left, then the six compressed
            ' digits centred between the start guard and the end of the digits.
            If BarType = tbarType.UPCE And bDrawGuardBars Then
                myX = 0
                pt1 = New System.Drawing.PointF(leftMargin - iCharWidth - 2, barHeightX + 4 + topMargin)
                g.DrawString(SubStr(bcode, 0, 1), textFont, drawBrush, pt1)
                guardBarWidth = yGuardBarRight - xGuardBarLeft
                myX = CInt((guardBarWidth - g.MeasureString(barCodeFinal, textFont).Width) / 2)
                If myX < 0 Then myX = 0
                pt1 = New System.Drawing.PointF(xGuardBarLeft + myX, barHeightX + 4 + topMargin)
                g.DrawString(barCodeFinal, textFont, drawBrush, pt1)
                pY = CInt(barHeightX + iTextHeight + 1 + topMargin)
                Exit Sub
            End If

            ' Generic layout: the text is centred between the left margin and rightMargin2. myX3
            ' is clamped at 0, so text wider than the symbol starts at the left margin.
            Dim ldif As Single
            ldif = rightMargin2 - leftMargin
            myX3 = CInt((ldif - g.MeasureString(barCodeFinal, textFont).Width) / 2)
            If myX3 < 0 Then myX3 = 0
            ' Text on top is placed at a fixed y of 4, not relative to the top margin.
            If Not bTextOnTop Then
                pt1 = New System.Drawing.PointF(leftMargin + myX3, barHeightX + topMargin + 4)
                g.DrawString(barCodeFinal, textFont, drawBrush, pt1)
            Else
                pt1 = New System.Drawing.PointF(leftMargin + myX3, 4)
                g.DrawString(barCodeFinal, textFont, drawBrush, pt1)
            End If
            pY = CInt(barHeightX + iTextHeight + 1 + topMargin)
        End If
    End Sub
    ''' <summary>
    ''' Writes an img tag for a freshly painted GIF of the barcode.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        ' Forgets a remembered file that has since been deleted, so a new name is made below.
        If sTmpImg <> "" AndAlso Not File.Exists(sTmpImg) Then
            sTmpImg = ""
        End If
        ' Runs before the write, so the file written below is never removed in this same call.
        DeleteOldImages()
        If sTmpImg = "" Then
            ' A new GUID, so that no two controls or requests write the same file. The
            ' "seltania" prefix and ".gif" suffix are what DeleteOldImages matches.
            sImageFile = "seltania" & Guid.NewGuid().ToString("N") & ".gif"
        End If
        ' sTmpImg is rebuilt from the bare name on every render, so the directory is never added
        ' twice.
        sTmpImg = sImageFile
        If sImageDir <> "" Then
            sTmpImg = sImageDir & Path.DirectorySeparatorChar & sTmpImg
        End If
        Dim fi As New FileInfo(sTmpImg)
        ' Rewrites the file on every render, even when the name is reused.
        saveToFile(fi.FullName, "GIF")
        Dim src As String = fi.FullName
        ' With a prefix, the browser gets prefix plus file name; otherwise it gets the server's
        ' full local path.
        If sImageHTMLpath <> "" Then
            src = sImageHTMLpath & sImageFile
        End If
        writer.Write("<img SRC=" & src & " ALT=Barcode BORDER=0>")
    End Sub
    ''' <summary>
    ''' Deletes files matching seltania*.gif in LocalImageDirectory, or in the process's current
    ''' directory when that is empty, once their last write is older than ImageRetainTime minutes. A
    ''' retain time of 0 or less removes every matching file.
    ''' </summary>
    Private Sub DeleteOldImages()
        ' CurDir is used when LocalImageDirectory is empty, the same place relative image paths
        ' resolve to.
        Dim dir As String = CurDir()
        If sImageDir <> "" Then
            dir = sImageDir
        End If
        Dim fi As FileInfo
        ' Directory.GetFiles throws when the directory does not exist, which would stop Render.
        Dim files() As String = Directory.GetFiles(dir, "seltania*.gif")
        Dim i As Integer
        Dim lastWrite As DateTime
        For i = 0 To files.GetUpperBound(0)
            fi = New FileInfo(files(i))
            lastWrite = fi.LastWriteTime
            ' Example: with the default of 30 minutes, a file last written 31 minutes ago is
            ' deleted.
            If lastWrite.AddMinutes(iImageAge) < Now Then
                File.Delete(files(i))
            End If
        Next
    End Sub
End Class
