''' <summary>
''' Drives a shown Form1 through the Gui helpers, which reach its private handlers and fields by
''' reflection and answer each modal dialog from a timer. Each test builds its own temporary folder
''' of GEM fonts with GemFont and checks what the form then shows. My.Settings carries values
''' between tests and between runs of the form, so the first test sets the filter before the form is
''' created.
''' </summary>
Public Class FormTests
    <Fact>
    Sub StartShowsSavedFilterAndRemovesOldSheets()
        ' A leftover sheet is planted in the form's temp folder, and the test expects the whole
        ' folder to be gone once the form has started.
        Dim temp = Path.Combine(Application.StartupPath, "temp-gemfontview")
        Directory.CreateDirectory(temp)
        File.WriteAllBytes(Path.Combine(temp, "old.gft-1.png"), {1})
        Global.GEMFontView.My.Settings.filter = "*.fnt"
        Using f = ShownForm()
            Assert.True(f.Visible)
            Assert.Equal("*.fnt", f.TextBox2.Text)
            Assert.False(Directory.Exists(temp))
        End Using
    End Sub

    <Fact>
    Sub AddFilesListsEachNewFileOnceWithItsFolderAsTooltip()
        Dim first = GemFont(Path.Combine(TempFolder(), "one.gft"), {LetterA})
        Dim second = GemFont(Path.Combine(TempFolder(), "two.gft"), {LetterA})
        Using f = ShownForm()
            ' The first path is chosen twice, yet the expected list holds one.gft only once, so
            ' adding a file already listed must do nothing.
            For Each file In {first, first, second}
                WithDialog(Sub() f.btnAddfile.PerformClick(), Sub(d) ChooseFile(d, file, "Open"))
            Next
            Assert.Equal({"one.gft", "two.gft"}, f.lstFiles.Items.Cast(Of String))
            ' Two pixels inside item 1's rectangle, so the mouse-move handler resolves to the
            ' second entry and its folder becomes the tooltip.
            Dim itemPoint = f.lstFiles.GetItemRectangle(1).Location + New Size(2, 2)
            CallPrivate(f, "lstFiles_MouseMove", f.lstFiles, New MouseEventArgs(MouseButtons.None, 0, itemPoint.X, itemPoint.Y, 0))
            Assert.Equal(Path.GetDirectoryName(second), f.ToolTip1.GetToolTip(f.lstFiles))
            ' Nothing is asserted here; an exception from the handler would surface through Invoke
            ' and fail the test.
            CallPrivate(f, "lstFiles_MouseDoubleClick", f.lstFiles, New MouseEventArgs(MouseButtons.Left, 2, 2, 200, 0))
        End Using
    End Sub

    <Fact>
    Sub FolderScanListsMatchingFilesOfFolderAndSubfolders()
        Dim folder = TempFolder()
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        GemFont(Path.Combine(folder, "top.gft"), {LetterA})
        GemFont(Path.Combine(folder, "sub", "inner.gft"), {LetterA})
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "not a font")
        Using f = ShownForm()
            f.TextBox2.Text = "*.gft"
            ' The folder dialog is only confirmed with OK, so the scan is expected to use the
            ' folder placed in dirName2.
            FieldOf("dirName2").SetValue(f, folder)
            WithDialog(Sub() f.btnFromfolder.PerformClick(), Sub(d) Click(d, "OK"))
            ' Sorted because the traversal order of folder and subfolder is not fixed; notes.txt
            ' must be left out by the filter.
            Assert.Equal({"inner.gft", "top.gft"}, f.lstFiles.Items.Cast(Of String).OrderBy(Function(n) n))
        End Using
    End Sub

    <Fact>
    Sub ClearListEmptiesItAndLaterFilesAreFoundAgain()
        Dim folder = TempFolder()
        Dim fonts = {GemFont(Path.Combine(folder, "a.gft"), {LetterA}), GemFont(Path.Combine(folder, "b.gft"), {LetterA})}
        Using f = ShownForm()
            CallPrivate(f, "addFiles", New Object() {fonts})
            ' MessageOf answers the confirmation with Yes and returns its text.
            Assert.Equal("Do you want to clear the list?", MessageOf(Sub() f.btnClearfiles.PerformClick(), "Yes"))
            Assert.Empty(f.lstFiles.Items)
            ' The same files added again in reverse order must reappear in that order, so clearing
            ' also forgets that they were listed.
            CallPrivate(f, "addFiles", New Object() {fonts.Reverse().ToArray()})
            Assert.Equal({"b.gft", "a.gft"}, f.lstFiles.Items.Cast(Of String))
            ' a.gft's full path is expected at index 2 of filePaths, although the list shows it at
            ' index 1.
            Assert.Equal(fonts(0), FieldOf("filePaths").GetValue(f)(2))
        End Using
    End Sub

    <Fact>
    Sub FTogglesZoomToFit()
        Using f = ShownForm()
            ' Pressing F once switches to Zoom and sizes the picture to the panel; pressing it
            ' again restores AutoSize.
            CallPrivate(f, "Form1_KeyDown", f, New KeyEventArgs(Keys.F))
            Assert.Equal(PictureBoxSizeMode.Zoom, f.PictureBox1.SizeMode)
            Assert.Equal(f.Panel1.Size, f.PictureBox1.Size)
            CallPrivate(f, "Form1_KeyDown", f, New KeyEventArgs(Keys.F))
            Assert.Equal(PictureBoxSizeMode.AutoSize, f.PictureBox1.SizeMode)
        End Using
    End Sub

    <Fact>
    Sub ResizingGrowsPanelAndPictureAlike()
        Using f = ShownForm()
            Dim panel = f.Panel1.Size, picture = f.PictureBox1.Size
            f.Size += New Size(100, 60)
            Assert.Equal(panel + New Size(100, 60), f.Panel1.Size)
            Assert.Equal(picture + New Size(100, 60), f.PictureBox1.Size)
        End Using
    End Sub

    <Fact>
    Sub FilterAndFolderOfOneRunAreThereAtTheNextStart()
        Dim folder = TempFolder()
        Using f = ShownForm()
            f.TextBox2.Text = "*.gft"
            FieldOf("dirName2").SetValue(f, folder)
            ' Closing is what stores the settings, and Reload rereads them from storage, so the
            ' second form sees the persisted values.
            f.Close()
        End Using
        Global.GEMFontView.My.Settings.Reload()
        Using f = ShownForm()
            Assert.Equal("*.gft", f.TextBox2.Text)
            Assert.Equal(folder, FieldOf("dirName2").GetValue(f))
        End Using
    End Sub
End Class
