''' <summary>
''' Checks the character sheet that selecting or starting a font puts in PictureBox1, and the image
''' files saved from it. The converter draws each set glyph bit as one black pixel on white, so a
''' correct sheet has exactly as many dark pixels as the glyphs have set bits.
''' </summary>
Public Class SheetTests
    ''' <summary>
    ''' Two 8-row glyphs, and one 16-row glyph whose rows set only the outer two bits.
    ''' </summary>
    Private ReadOnly TwoNarrow As Byte()() = {LetterA, New Byte() {&H7C, &H42, &H7C, &H42, &H42, &H7C, 0, 0}}
    Private ReadOnly OneTall As Byte()() = {Enumerable.Repeat(CByte(&H81), 16).ToArray()}

    ''' <summary>
    ''' Counts 1 bits over all glyph bytes; LetterA gives 2+2+2+6+2+2 = 16.
    ''' </summary>
    Private Shared Function SetBits(glyphs As Byte()()) As Integer
        Return glyphs.SelectMany(Function(g) g).Sum(Function(b) Enumerable.Range(0, 8).Count(Function(bit) (b >> bit And 1) = 1))
    End Function

    ''' <summary>
    ''' Copying into a Bitmap lets GetPixel read any loaded image; brightness under 0.5 counts as
    ''' black.
    ''' </summary>
    Private Shared Function BlackPixels(picture As Image) As Integer
        Dim sheet As New Bitmap(picture)
        Return Enumerable.Range(0, sheet.Width * sheet.Height).Count(Function(i) sheet.GetPixel(i Mod sheet.Width, i \ sheet.Width).GetBrightness() < 0.5)
    End Function

    <Fact>
    Sub SelectingAnEntryShowsThatFontsCharacters()
        Dim folder = TempFolder()
        Dim fonts = {GemFont(Path.Combine(folder, "narrow.gft"), TwoNarrow), GemFont(Path.Combine(folder, "tall.gft"), OneTall)}
        Using f = ShownForm()
            CallPrivate(f, "addFiles", New Object() {fonts})
            f.lstFiles.SelectedIndex = 0
            Dim narrow = f.PictureBox1.Image.Size
            Assert.Equal(SetBits(TwoNarrow), BlackPixels(f.PictureBox1.Image))
            f.lstFiles.SelectedIndex = 1
            Dim tall = f.PictureBox1.Image.Size
            Assert.Equal(SetBits(OneTall), BlackPixels(f.PictureBox1.Image))
            ' Cells are widest plus one by height plus one: TwoNarrow gives two 9-pixel cells, 18
            ' by 9, while OneTall gives one cell, 9 by 17.
            Assert.True(tall.Height > narrow.Height AndAlso tall.Width < narrow.Width)
        End Using
    End Sub

    <Fact>
    Sub WhatCannotBeShownLeavesNoPicture()
        Dim folder = TempFolder()
        Dim font = GemFont(Path.Combine(folder, "narrow.gft"), TwoNarrow)
        ' A 99-byte zero file, a .gft of text, and a non-.gft text file.
        Dim small = Path.Combine(folder, "small.gft"), notGem = Path.Combine(folder, "notes.gft"), other = Path.Combine(folder, "notes.txt")
        File.WriteAllBytes(small, New Byte(98) {})
        File.WriteAllText(notGem, New String("x"c, 200))
        File.WriteAllText(other, New String("x"c, 200))
        Using f = ShownForm()
            Assert.Equal("Error!", MessageOf(Sub() CallPrivate(f, "Start2", small)))
            CallPrivate(f, "Start2", font)
            Assert.Equal("Error!", MessageOf(Sub() CallPrivate(f, "Start2", notGem)))
            ' After a good font, a file that fails must clear the picture rather than keep the
            ' previous sheet.
            Assert.Null(f.PictureBox1.Image)
            Dim missing = Path.Combine(folder, "missing.gft")
            Assert.Equal("File Not Found: " & missing, MessageOf(Sub() CallPrivate(f, "Start2", missing)))
            CallPrivate(f, "Start2", font)
            ' A file without the .gft extension shows no message and still clears the picture.
            Assert.Null(MessageOf(Sub() CallPrivate(f, "Start2", other)))
            Assert.Null(f.PictureBox1.Image)
        End Using
    End Sub

    <Fact>
    Sub SaveWritesTheFormatOfTheChosenFilter()
        Dim folder = TempFolder()
        Dim extensions = {"jpg", "gif", "bmp", "png", "tif"}
        ' Well-known leading bytes of JPEG, GIF, BMP, PNG and little-endian TIFF, in the same
        ' order as the save filters.
        Dim signatures = {New Byte() {&HFF, &HD8}, New Byte() {&H47, &H49, &H46}, New Byte() {&H42, &H4D}, New Byte() {&H89, &H50, &H4E, &H47}, New Byte() {&H49, &H49, &H2A, 0}}
        Using f = ShownForm()
            CallPrivate(f, "Start2", GemFont(Path.Combine(folder, "narrow.gft"), TwoNarrow))
            For index = 1 To 5
                Dim target = Path.Combine(folder, "sheet." & extensions(index - 1))
                ' The filter index is set before the dialog opens, and the written bytes must
                ' match that filter whatever the chosen extension.
                f.SaveFileDialog1.FilterIndex = index
                WithDialog(Sub() f.ToolStripMenuItem5.PerformClick(), Sub(d) ChooseFile(d, target, "Save"))
                Assert.Equal(signatures(index - 1), File.ReadAllBytes(target).Take(signatures(index - 1).Length))
            Next
        End Using
    End Sub
End Class
