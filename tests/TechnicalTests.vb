''' <summary>
''' Checks that the form's technical message reads face ID and top line distance as whole 16-bit
''' words and cuts the face name at its first NUL, and that a file too short for the header shows
''' "Error!" both when selected and on Button1.
''' </summary>
Public Class TechnicalTests
    <Fact>
    Sub TechnicalShowsWholeWordsAndTheFaceNameUpToTheFirstNulAndRefusesAShortFile()
        ' 300 needs both bytes of a word, so a reader taking only one byte would show 44.
        Dim font = GemFont(Path.Combine(TempFolder(), "wide.gft"), {New Byte() {&HFF, &H81, &H81, &H81, &H81, &H81, &H81, &HFF}}, faceId:=300, top:=300, faceName:="Big" & ChrW(0) & "Tail")
        Using f = ShownForm()
            CallPrivate(f, "addFiles", New Object() {New String() {font}})
            Assert.Null(MessageOf(Sub() f.Button1.PerformClick()))
            f.lstFiles.SelectedIndex = 0
            Dim message = MessageOf(Sub() f.Button1.PerformClick())
            Assert.Contains("Face ID: 300" & vbCrLf, message)
            Assert.Contains("Face Name: Big" & vbCrLf, message)
            Assert.Contains("Top Line Distance: 300" & vbCrLf, message)
            Dim shortFile = Path.Combine(TempFolder(), "short.gft")
            ' New Byte(60) gives 61 zero bytes.
            File.WriteAllBytes(shortFile, New Byte(60) {})
            CallPrivate(f, "addFiles", New Object() {New String() {shortFile}})
            ' Selecting the short file already raises the error box.
            Assert.Equal("Error!", MessageOf(Sub() f.lstFiles.SelectedIndex = 1))
            Assert.Equal("Error!", MessageOf(Sub() f.Button1.PerformClick()))
        End Using
    End Sub
End Class
