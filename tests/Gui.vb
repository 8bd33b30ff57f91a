Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives Form1 as the program creates it: private handlers and fields by reflection, modal
' dialogs answered by a timer that finds them in Application.OpenForms.
Module Gui
    Friend ReadOnly LetterA As Byte() = {&H18, &H24, &H42, &H7E, &H42, &H42, 0, 0}

    Function ShownForm() As GEMFontView.Form1
        Dim f As New GEMFontView.Form1()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Sub CallPrivate(f As Object, name As String, ParamArray args() As Object)
        GetType(GEMFontView.Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, args)
    End Sub

    Function FieldOf(name As String) As FieldInfo
        Return GetType(GEMFontView.Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
    End Function

    ' Runs action; the first dialog it opens gets answer, and its form is returned (Nothing if none opened).
    Function WithDialog(action As Action, answer As Action(Of Form)) As Form
        Dim dialog As Form = Nothing
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       dialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(o) o.Visible AndAlso Not TypeOf o Is GEMFontView.Form1)
                                       If dialog IsNot Nothing Then
                                           timer.Stop()
                                           answer(dialog)
                                       End If
                                   End Sub
            timer.Start()
            action()
        End Using
        Return dialog
    End Function

    ' The text of the message box that action shows, answered with button; Nothing if none is shown.
    Function MessageOf(action As Action, Optional button As String = "OK") As String
        Dim box = WithDialog(action, Sub(d) Click(d, button))
        If box Is Nothing Then Return Nothing
        Return box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
    End Function

    ' Mono's file dialogs: the file name box is the plain editable ComboBox.
    Sub ChooseFile(dialog As Form, path As String, button As String)
        Controls(dialog).OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
        Click(dialog, button)
    End Sub

    Sub Click(dialog As Form, button As String)
        Controls(dialog).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = button).PerformClick()
    End Sub

    Function Controls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    ' Writes a GEM bitmap font: one 8-pixel-wide character per glyph from character 65, each glyph
    ' its rows of bits, high bit leftmost.
    Function GemFont(path As String, glyphs As Byte()(), Optional faceId As Integer = 1, Optional top As Integer = 7, Optional faceName As String = "Test") As String
        Dim height = glyphs(0).Length, count = glyphs.Length
        Dim data(88 + 2 * (count + 1) + count * height - 1) As Byte
        Dim word = Sub(offset As Integer, value As Integer) BitConverter.GetBytes(CUShort(value)).CopyTo(data, offset)
        word(0, faceId)
        Text.Encoding.ASCII.GetBytes(faceName).CopyTo(data, 4)
        word(36, 65)
        word(38, 64 + count)
        word(40, top)
        BitConverter.GetBytes(88).CopyTo(data, 72)
        BitConverter.GetBytes(88 + 2 * (count + 1)).CopyTo(data, 76)
        word(80, count)
        word(82, height)
        For c = 0 To count
            word(88 + 2 * c, 8 * c)
        Next
        For c = 0 To count - 1
            For row = 0 To height - 1
                data(88 + 2 * (count + 1) + row * count + c) = glyphs(c)(row)
            Next
        Next
        File.WriteAllBytes(path, data)
        Return path
    End Function

    Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
