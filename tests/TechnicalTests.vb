Public Class TechnicalTests
    <Fact>
    Sub TechnicalShowsWholeWordsAndTheFaceNameUpToTheFirstNul()
        Dim font = GemFont(Path.Combine(TempFolder(), "wide.gft"), {New Byte() {&HFF, &H81, &H81, &H81, &H81, &H81, &H81, &HFF}}, faceId:=300, top:=300, faceName:="Big" & ChrW(0) & "Tail")
        Using f = ShownForm()
            CallPrivate(f, "addFiles", New Object() {New String() {font}})
            Assert.Null(MessageOf(Sub() f.Button1.PerformClick()))
            f.lstFiles.SelectedIndex = 0
            Dim message = MessageOf(Sub() f.Button1.PerformClick())
            Assert.Contains("Face ID: 300" & vbCrLf, message)
            Assert.Contains("Face Name: Big" & vbCrLf, message)
            Assert.Contains("Top Line Distance: 300" & vbCrLf, message)
        End Using
    End Sub
End Class
