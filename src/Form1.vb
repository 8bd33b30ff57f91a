' Lets the user collect GEM bitmap font files (.gft) into a list and shows the selected font as an
' image; files are picked one by one or gathered recursively from a folder with a wildcard filter.
' Selecting a list item runs Start, then ConvertFiles, then Start2. Start2 has an external
' converter in the startup folder write a PNG sheet into a temp folder, then loads that sheet into
' the picture box. The list and the parallel filePaths/folderPaths arrays are offset by one, and
' isBusy, isCancelled and isProcessed coordinate long operations that pump messages with DoEvents.
' Other actions show the font's header fields, save the shown image in other formats, and toggle
' zoom with F.
Imports System.ComponentModel
Imports System.Drawing.Imaging

Public Class Form1
    ''' <summary>
    ''' Loads one font into PictureBox1: str1 is a path, or empty to use the selected list item.
    ''' Files under 100 bytes are rejected, and only the gft extension produces an image; any other
    ''' extension just clears the picture box.
    ''' </summary>
    Private Sub Start2(ByVal str1 As String)
        Dim filename2 As String
        filename2 = str1
        ToolStripStatusLabel1.Text = ""
        If str1 = "" Then
            ' List index i maps to filePaths(i + 1) because slot 0 is unused.
            filename2 = filePaths(lstFiles.SelectedIndex + 1)
        End If
        If My.Computer.FileSystem.FileExists(filename2) = False Then
            MessageBox.Show("File Not Found: " & filename2)
        Else
            Dim bytes As Long = New IO.FileInfo(filename2).Length
            If (bytes < 100) Then
                MessageBox.Show("Error!")
            Else
                Me.Cursor = Cursors.WaitCursor
                ' Disposing before clearing releases the previous image, and with it the lock
                ' Image.FromFile keeps on its PNG.
                If PictureBox1.Image IsNot Nothing Then PictureBox1.Image.Dispose()
                PictureBox1.Image = Nothing
                ToolStripStatusLabel1.Text = ""
                ' DoEvents lets the cleared picture and status repaint before the blocking
                ' conversion starts.
                Application.DoEvents()
                ' The extension is lowercased and stripped of its dot, so both .GFT and .gft match
                ' below.
                Dim ext2 = New IO.FileInfo(filename2).Extension.ToLower.TrimStart(New Char() {"."c})
                Dim nm2 = New IO.FileInfo(filename2).Name
                If ext2 = "gft" Then 'gem bitmap font 
                    'use Deark
                    If My.Computer.FileSystem.DirectoryExists(Application.StartupPath & "\temp-gemfontview") = False Then
                        My.Computer.FileSystem.CreateDirectory(Application.StartupPath & "\temp-gemfontview")
                    End If
                    ' Number gives each conversion a fresh output name, e.g. font.gft-1.png then
                    ' font.gft-2.png, so a new run never writes over a sheet from this session.
                    Number = Number + 1
                    Using myProcess As New Process()
                        myProcess.StartInfo.FileName = (Application.StartupPath & "\deark.exe")
                        myProcess.StartInfo.CreateNoWindow = True
                        myProcess.StartInfo.UseShellExecute = False

                        ' Chr(34) wraps both paths in quotes so spaces survive the argument split;
                        ' the output path built here must match the one loaded below.
                        myProcess.StartInfo.Arguments = Chr(34) & filename2 & Chr(34) & " -opt char:output=image -t " & Chr(34) & Application.StartupPath & "\temp-gemfontview\" & nm2 & "-" & Number.ToString + ".png" & Chr(34)
                        If myProcess.Start() Then
                            ' Waits at most 30000 ms (30 s). A converter still running after that
                            ' is killed, and the load below then fails into the Catch if no PNG
                            ' was written.
                            myProcess.WaitForExit(30000)
                            If (Not myProcess.HasExited) Then
                                myProcess.Kill()
                            End If
                        End If
                    End Using
                    Try
                        ' Image.FromFile throws if the converter produced no file or an unreadable
                        ' one.
                        PictureBox1.Image = Image.FromFile(IO.Path.GetFullPath(Application.StartupPath & "\temp-gemfontview\" & nm2 & "-" & Number.ToString + ".png"))
                        ToolStripStatusLabel1.Text = ""
                    Catch
                        ToolStripStatusLabel1.Text = filename2
                        MsgBox("Error!")
                        ' Resets the picture box to the size Form1_Resize uses as its base.
                        PictureBox1.Size = New Size(827, 542)
                    End Try
                End If
                Me.Cursor = Cursors.Default
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set while a long action runs; handlers check it so a click arriving during DoEvents doesn't
    ''' start a second action, and closing is refused while it is set.
    ''' </summary>
    Private isBusy As Boolean
    ''' <summary>
    ''' Raised by Stop or by a refused close; the folder scan checks it between subfolders.
    ''' </summary>
    Private isCancelled As Boolean
    ''' <summary>
    ''' True only while Start2 runs from ConvertFiles or from the command line; btnStop uses it to
    ''' show that it must wait.
    ''' </summary>
    Private isProcessed As Boolean

    ''' <summary>
    ''' Tracks the F zoom toggle; it starts False, so the first F switches to Zoom.
    ''' </summary>
    Private isZoom As Boolean

    ''' <summary>
    ''' Parallel to folderPaths and shifted by one against lstFiles.Items, see Form1_Load.
    ''' </summary>
    Private filePaths() As String = {}
    Private folderPaths() As String = {}
    Dim dirName2 As String
    Dim filter2 As String

    ''' <summary>
    ''' Only ever incremented, so output names stay unique for the life of the form.
    ''' </summary>
    Dim Number As Integer = 0

    ''' <summary>
    ''' A close during a busy operation becomes a cancel request, and the user must close again once
    ''' the work stops. Settings are saved only on a close that goes through.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        If isBusy Then
            isCancelled = True
            e.Cancel = True
        Else
            SaveSettings()
        End If
    End Sub

    ''' <summary>
    ''' Persists the last folder and the filter text so Form1_Load can restore them on the next run.
    ''' </summary>
    Private Sub SaveSettings()
        My.Settings.dirName = dirName2
        filter2 = TextBox2.Text
        My.Settings.filter = filter2
        My.Settings.Save()
    End Sub

    Private Sub btnAddfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddfile.Click
        If isBusy = False Then
            OpenFileDialog1.Filter = "GEM Bitmap Font|*.gft" & "|All files|*.*"
            If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                isBusy = True
                addFiles(OpenFileDialog1.FileNames)
                isBusy = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends each path not already in filePaths, growing both arrays to cnt + 2 so that index cnt
    ''' + 1 exists. Example: with 2 items the arrays have length 3, and a new file resizes them to 4
    ''' and lands at index 3. Any exception is swallowed, and files added before it stay in the
    ''' list.
    ''' </summary>
    Private Sub addFiles(ByVal TfileNames() As String)
        Try
            Dim cnt As Integer = lstFiles.Items.Count
            For Each t As String In TfileNames
                If Not filePaths.Contains(t) Then
                    Dim fInfo As New IO.FileInfo(t)
                    Array.Resize(filePaths, cnt + 2)
                    Array.Resize(folderPaths, cnt + 2)
                    filePaths(cnt + 1) = t
                    folderPaths(cnt + 1) = fInfo.DirectoryName
                    lstFiles.Items.Add(fInfo.Name)
                    cnt = cnt + 1
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clears the list and both arrays together so their indexes stay in step.
    ''' </summary>
    Private Sub btnClearfiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearfiles.Click
        If isBusy = False Then
            If (lstFiles.Items.Count) > 0 Then
                If MessageBox.Show("Do you want to clear the list?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    lstFiles.Items.Clear()
                    filePaths = {}
                    folderPaths = {}
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts from the last chosen folder; the scan shows the progress bar and enables Stop while
    ''' it runs.
    ''' </summary>
    Private Sub btnFromfolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFromfolder.Click
        If isBusy = False Then
            FolderBrowserDialog1.SelectedPath = dirName2
            If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK AndAlso FolderBrowserDialog1.SelectedPath <> "" Then
                Dim t As String = FolderBrowserDialog1.SelectedPath
                dirName2 = t
                Try
                    ProgressBar1.Visible = True
                    btnStop.Enabled = True
                    isBusy = True
                    isCancelled = False
                    ' addFilesFromFolder catches its own exceptions, so the reset lines after it
                    ' still run.
                    addFilesFromFolder(t)
                    ProgressBar1.Visible = False
                    btnStop.Enabled = False
                    isBusy = False
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds matching files in folderPath, then recurses into each subfolder. Each level has its own
    ''' Try, so a folder that can't be read drops only its own subtree while its siblings still get
    ''' scanned. DoEvents lets a Stop click set isCancelled, and each level then leaves its loop at
    ''' its next check.
    ''' </summary>
    Private Sub addFilesFromFolder(ByVal folderPath As String)
        Try
            ' TextBox2 holds a wildcard pattern, such as *.gft, that is passed to
            ' Directory.GetFiles.
            filter2 = TextBox2.Text
            addFiles(IO.Directory.GetFiles(folderPath, filter2))
            For Each d As String In IO.Directory.GetDirectories(folderPath)
                Application.DoEvents()
                If isCancelled Then Exit For Else addFilesFromFolder(d)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Saves the same settings as SaveSettings before exiting.
    ''' </summary>
    Private Sub btnQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQuit.Click
        If MessageBox.Show("Do you want to exit the application?", "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            My.Settings.dirName = dirName2
            filter2 = TextBox2.Text
            My.Settings.filter = filter2
            My.Settings.Save()
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Shows the selected font unless a job is already running, and holds isBusy for the duration
    ''' so the other handlers stay idle.
    ''' </summary>
    Private Sub Start()
        If isBusy = False Then
            If lstFiles.Items.Count = 0 Then
                MessageBox.Show("There are no files to show." & vbCrLf & "Please add files.", "Add files", MessageBoxButtons.OK, MessageBoxIcon.Error)
                'does nothing and exit
            Else
                isBusy = True
                Call ConvertFiles()
                isBusy = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' isProcessed marks the span in which btnStop reports that it is waiting.
    ''' </summary>
    Private Sub ConvertFiles()
        isProcessed = True
        Start2("")
        isProcessed = False
    End Sub

    ''' <summary>
    ''' Only sets the flag. The folder scan notices it at its next DoEvents check, but Start2 never
    ''' reads it, so a running conversion finishes on its own.
    ''' </summary>
    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        isCancelled = True
        If isProcessed = True Then
            btnStop.Enabled = False
            btnStop.Text = "Waiting..."
        End If
        ProgressBar1.Visible = False
        btnStop.Enabled = False
    End Sub

    ''' <summary>
    ''' Opens the font file with whatever program the shell associates with its extension.
    ''' </summary>
    Private Sub lstFiles_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstFiles.MouseDoubleClick
        If lstFiles.SelectedIndex = -1 Then
            Exit Sub
        End If
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim FullFilePath As String = filePaths(lstFiles.SelectedIndex + 1)
            Process.Start(FullFilePath)
        End If
    End Sub

    ''' <summary>
    ''' Clears the PNG sheets left by a previous run before anything new is written.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Show()
        Me.Focus()
        '---remove old files
        Dim oldSheet = Dir(Application.StartupPath & "\temp-gemfontview\*.png")
        Do While oldSheet <> ""
            Kill(Application.StartupPath & "\temp-gemfontview\" & oldSheet)
            oldSheet = Dir()
        Loop
        If My.Computer.FileSystem.DirectoryExists(Application.StartupPath & "\temp-gemfontview") Then
            ' This option makes the call throw instead of deleting if anything other than the
            ' removed PNGs remains.
            My.Computer.FileSystem.DeleteDirectory(Application.StartupPath & "\temp-gemfontview", FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
        End If

        dirName2 = My.Settings.dirName
        filter2 = My.Settings.filter
        TextBox2.Text = filter2
        ' Slot 0 of filePaths and folderPaths is never used. List item i lives at index i + 1
        ' in both arrays.
        ReDim filePaths(0)
        ReDim folderPaths(0)
        ' A path given on the command line is shown straight away without being added to the list;
        ' the busy flags are held as in Start.
        If My.Application.CommandLineArgs.Count > 0 Then
            Dim fontFile As String = My.Application.CommandLineArgs.Item(0)
            isBusy = True
            isProcessed = True
            Start2(fontFile)
            isProcessed = False
            isBusy = False
        End If
    End Sub

    'file location tooltip'
    Private Sub lstFiles_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstFiles.MouseMove
        ' IndexFromPoint returns -1 when the pointer is not over an item.
        Dim itemIndex As Integer = lstFiles.IndexFromPoint(e.Location)
        If itemIndex <> -1 AndAlso itemIndex < lstFiles.Items.Count Then
            ' Comparing first avoids setting the tooltip again on every mouse move over the same
            ' item.
            If ToolTip1.GetToolTip(lstFiles) <> folderPaths(itemIndex + 1) Then
                ToolTip1.SetToolTip(lstFiles, folderPaths(itemIndex + 1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every selection change, by mouse or by keys, reloads the preview.
    ''' </summary>
    Private Sub lstFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstFiles.SelectedIndexChanged
        Call Start()
    End Sub

    ''' <summary>
    ''' Grows the panel and picture box by the same amount the form grows beyond its base size; e.g.
    ''' a form 1150 wide gives Panel1 a width of 930 and PictureBox1 a width of 927.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Panel1.Width = 830 + (Me.Width - 1050)
        Panel1.Height = 545 + (Me.Height - 685)
        PictureBox1.Width = 827 + (Me.Width - 1050)
        PictureBox1.Height = 542 + (Me.Height - 685)
    End Sub

    'zoom to fit screen'
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F Then
            ' This code checks the value of the global Boolean variable
            ' and then changes its value. '
            isZoom = Not isZoom
            If isZoom Then
                ' Sets the SizeMode to the Zoom value if the global variable is
                ' True. Otherwise, the SizeMode is set to the AutoSize value. '
                PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
                ' In Zoom mode the box must fill the panel so the image scales to the visible
                ' area; AutoSize instead lets the box take the image's own size.
                PictureBox1.Size = Panel1.Size
            Else
                PictureBox1.SizeMode = PictureBoxSizeMode.AutoSize
            End If
            Me.ActiveControl = StatusStrip1 'otherwise second mousedown will change toggle zoom view
        End If
    End Sub

    ''' <summary>
    ''' Swallows f so the list box does not jump to an item starting with f when F is pressed to
    ''' toggle zoom.
    ''' </summary>
    Private Sub lstFiles_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles lstFiles.KeyPress
        If LCase(e.KeyChar) = "f" Then
            e.Handled = True
        End If
    End Sub

    Private Sub ToolStripMenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem5.Click
        If PictureBox1.Image IsNot Nothing Then
            'saveimage
            Dim Tname As String
            SaveFileDialog1.FileName = ""
            SaveFileDialog1.Filter = "JPEG file|*.jpg"
            SaveFileDialog1.Filter += "|Graphics Interchange Format|*.gif"
            SaveFileDialog1.Filter += "|Windows Bitmap|*.bmp"
            SaveFileDialog1.Filter += "|Portable Network Graphics|*.png"
            SaveFileDialog1.Filter += "|Tag Image File Format|*.tif"
            ' FilterIndex is 1-based and follows the order in which the filter pairs were appended
            ' above, so 1 is JPEG and 5 is TIFF.
            If (SaveFileDialog1.ShowDialog() <> DialogResult.Cancel) Then
                Tname = SaveFileDialog1.FileName
                Select Case SaveFileDialog1.FilterIndex
                    Case 1
                        PictureBox1.Image.Save(Tname, ImageFormat.Jpeg)
                    Case 2
                        PictureBox1.Image.Save(Tname, ImageFormat.Gif)
                    Case 3
                        PictureBox1.Image.Save(Tname, ImageFormat.Bmp)
                    Case 4
                        PictureBox1.Image.Save(Tname, ImageFormat.Png)
                    Case 5
                        PictureBox1.Image.Save(Tname, ImageFormat.Tiff)
                End Select
            End If
            ' Moves focus off the list for the same reason as in Form1_KeyDown.
            Me.ActiveControl = StatusStrip1
        End If
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Call callWebsite("https://fontview-author.example/gemfontview.html")
    End Sub

    ''' <summary>
    ''' Process.Start hands the URL to the shell's default handler; a failure is shown in a message
    ''' box instead of being thrown.
    ''' </summary>
    Private Sub callWebsite(ByVal Url As String)
        'if the program must show a website
        Try
            System.Diagnostics.Process.Start(Url)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Could not open website", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the header of the selected font: fifteen numeric fields read from fixed offsets, plus
    ''' the face name taken from the bytes between them.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If lstFiles.SelectedIndex = -1 Then
            Exit Sub
        End If

        'load file
        Dim filename2 As String
        filename2 = filePaths(lstFiles.SelectedIndex + 1)

        Dim bytearray() As Byte
        Dim str As String
        bytearray = IO.File.ReadAllBytes(filename2)
        ' The header fields read below end at byte 62.
        If bytearray.Length < 62 Then
            MessageBox.Show("Error!")
            Exit Sub
        End If
        ' The file is read a second time as text only to pull out the name. Mid is 1-based, so
        ' position 5 is byte offset 4, and 32 characters cover offsets 4 through 35 as long as
        ' those bytes decode to one character each.
        str = IO.File.ReadAllText(filename2)
        Name = Mid(str, 5, 32)
        ' The name is cut at its first NUL, e.g. Swiss followed by zero padding becomes Swiss;
        ' with no NUL, all 32 characters are kept.
        Dim pos As Integer = InStr(1, Name, Chr(0))
        If pos > 0 Then
            Name = Mid(Name, 1, pos - 1)
        End If

        Dim strt As String
        ' Each field is a 16-bit little-endian word.
        strt = "Face ID: " & BitConverter.ToUInt16(bytearray, 0).ToString & vbCrLf
        strt = strt & "Face Size: " & BitConverter.ToUInt16(bytearray, 2).ToString & vbCrLf
        strt = strt & "Face Name: " & Name & vbCrLf
        ' Offsets 36 to 60 follow the name block directly, two bytes per field.
        strt = strt & "Lowest Character: " & BitConverter.ToUInt16(bytearray, 36).ToString & vbCrLf
        strt = strt & "Highest Character: " & BitConverter.ToUInt16(bytearray, 38).ToString & vbCrLf
        strt = strt & "Top Line Distance: " & BitConverter.ToUInt16(bytearray, 40).ToString & vbCrLf
        strt = strt & "Ascent Line Distance: " & BitConverter.ToUInt16(bytearray, 42).ToString & vbCrLf
        strt = strt & "Half Line Distance: " & BitConverter.ToUInt16(bytearray, 44).ToString & vbCrLf
        strt = strt & "Descent Line Distance: " & BitConverter.ToUInt16(bytearray, 46).ToString & vbCrLf
        strt = strt & "Bottom Line Distance: " & BitConverter.ToUInt16(bytearray, 48).ToString & vbCrLf
        strt = strt & "Character Width: " & BitConverter.ToUInt16(bytearray, 50).ToString & vbCrLf
        strt = strt & "Character Cell Width: " & BitConverter.ToUInt16(bytearray, 52).ToString & vbCrLf
        strt = strt & "Left Offset: " & BitConverter.ToUInt16(bytearray, 54).ToString & vbCrLf
        strt = strt & "Right Offset: " & BitConverter.ToUInt16(bytearray, 56).ToString & vbCrLf
        strt = strt & "Thickening Size: " & BitConverter.ToUInt16(bytearray, 58).ToString & vbCrLf
        strt = strt & "Underline Size: " & BitConverter.ToUInt16(bytearray, 60).ToString & vbCrLf
        MsgBox(strt)
    End Sub

    ''' <summary>
    ''' Returns focus to the filter box when f is typed, since the F handler in Form1_KeyDown moves
    ''' focus to StatusStrip1.
    ''' </summary>
    Private Sub TextBox2_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox2.KeyPress
        If LCase(e.KeyChar) = "f" Then
            Me.ActiveControl = TextBox2
        End If
    End Sub

End Class
