''' <summary>
''' Scales every control of a form with the form's client size. FindAllControls records each
''' control's bounds and font size against the client size of that moment; ResizeAllControls
''' scales them to the current client size.
''' </summary>
Public Class Resizer

    Private OrigClientSize As Size
    Private ReadOnly OrigBounds As New Dictionary(Of Control, Rectangle)
    Private ReadOnly OrigFontSize As New Dictionary(Of Control, Single)

    Public Sub FindAllControls(ByVal frm As Control)
        OrigClientSize = frm.ClientSize
        OrigBounds.Clear()
        OrigFontSize.Clear()
        AddControls(frm)
    End Sub

    Private Sub AddControls(ByVal parent As Control)
        For Each c As Control In parent.Controls
            OrigBounds(c) = c.Bounds
            OrigFontSize(c) = c.Font.SizeInPoints
            AddControls(c)
        Next
    End Sub

    Public Sub ResizeAllControls(ByVal frm As Form)
        ' Resize fires during InitializeComponent, before FindAllControls, and on a minimised form:
        ' both leave the controls alone.
        If OrigBounds.Count = 0 OrElse frm.WindowState = FormWindowState.Minimized Then Exit Sub
        If frm.ClientSize.Width = 0 OrElse frm.ClientSize.Height = 0 Then Exit Sub

        Dim kx As Single = frm.ClientSize.Width / OrigClientSize.Width
        Dim ky As Single = frm.ClientSize.Height / OrigClientSize.Height
        For Each c As Control In OrigBounds.Keys
            Dim r As Rectangle = OrigBounds(c)
            c.SetBounds(CInt(r.X * kx), CInt(r.Y * ky), CInt(r.Width * kx), CInt(r.Height * ky))
            c.Font = New Font(c.Font.FontFamily, OrigFontSize(c) * Math.Min(kx, ky), c.Font.Style, GraphicsUnit.Point)
        Next
    End Sub

End Class
