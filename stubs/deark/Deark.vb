' Stand-in for the Deark converter, not Deark itself: it does only what GEMFontView calls,
'     deark.exe "<font.gft>" -opt char:output=image -t "<sheet.png>"
' It reads a GEM bitmap font and draws its characters, lowest to highest, black on white, into a
' character sheet of 16 cells to a row, saved as PNG. A file that is not a GEM font writes nothing
' and exits non-zero.
Imports System.Drawing.Imaging

Module Deark
    Const CellsPerRow As Integer = 16

    Function Main(ByVal args() As String) As Integer
        Dim t As Integer = Array.IndexOf(args, "-t")
        If t < 0 OrElse t + 1 >= args.Length Then Return 2
        Dim data() As Byte
        Try
            data = IO.File.ReadAllBytes(args(0))
        Catch
            Return 1
        End Try
        If data.Length < 84 Then Return 1

        ' The header's fields are little-endian words; the two table offsets are 32-bit.
        Dim lowest As Integer = BitConverter.ToUInt16(data, 36)
        Dim highest As Integer = BitConverter.ToUInt16(data, 38)
        Dim offsetTable As Long = BitConverter.ToUInt32(data, 72)
        Dim fontData As Long = BitConverter.ToUInt32(data, 76)
        Dim formWidth As Integer = BitConverter.ToUInt16(data, 80)
        Dim formHeight As Integer = BitConverter.ToUInt16(data, 82)
        Dim count As Integer = highest - lowest + 1
        If count < 1 OrElse offsetTable + 2 * (count + 1) > data.Length OrElse fontData + CLng(formWidth) * formHeight > data.Length Then Return 1

        ' Each character's first pixel column in the font form, plus one entry past the last.
        Dim columns(count) As Integer
        Dim widest As Integer = 0
        For c = 0 To count
            columns(c) = BitConverter.ToUInt16(data, CInt(offsetTable + 2 * c))
            If c > 0 Then widest = Math.Max(widest, columns(c) - columns(c - 1))
        Next

        Dim cellWidth As Integer = widest + 1
        Dim cellHeight As Integer = formHeight + 1
        Using sheet As New Bitmap(Math.Min(count, CellsPerRow) * cellWidth, ((count + CellsPerRow - 1) \ CellsPerRow) * cellHeight)
            Using g As Graphics = Graphics.FromImage(sheet)
                g.Clear(Color.White)
            End Using
            For c = 0 To count - 1
                Dim x0 As Integer = (c Mod CellsPerRow) * cellWidth
                Dim y0 As Integer = (c \ CellsPerRow) * cellHeight
                For col = columns(c) To Math.Min(columns(c + 1), formWidth * 8) - 1
                    For row = 0 To formHeight - 1
                        ' The form is rows of bits, high bit leftmost.
                        If (data(CInt(fontData + row * formWidth + col \ 8)) And (&H80 >> (col Mod 8))) <> 0 Then
                            sheet.SetPixel(x0 + col - columns(c), y0 + row, Color.Black)
                        End If
                    Next
                Next
            Next
            sheet.Save(IO.Path.GetFullPath(args(t + 1)), ImageFormat.Png)
        End Using
        Return 0
    End Function
End Module
