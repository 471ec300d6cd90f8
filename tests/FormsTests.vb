''' <summary>
''' Checks the Windows Forms helpers of Win32Utils: centring a window or control, help keywords,
''' image loading and key codes.
''' </summary>
Public Class FormsTests
    <Fact>
    Public Sub SetWindowScreenPositionCentresOnScreen()
        Dim f As New Form
        f.Size = New Size(200, 100)
        Win32Utils.SetWindowScreenPosition(f)
        ' Doubling Left keeps the check in integers: a 200-wide form is centred when twice its
        ' offset equals screen width minus 200.
        Assert.Equal(Screen.PrimaryScreen.Bounds.Width - 200, 2 * f.Left)
        Assert.Equal(Screen.PrimaryScreen.Bounds.Height - 100, 2 * f.Top)
    End Sub

    <Fact>
    Public Sub SetWindowPositionCentresWithinParentSize()
        Dim parent As New Panel, child As New Button
        parent.SetBounds(50, 70, 300, 200)
        child.Size = New Size(100, 50)
        Win32Utils.SetWindowPosition(parent, child)
        ' Only the sizes count: (300-100)/2 = 100 and (200-50)/2 = 75; the parent's own 50,70
        ' position does not enter.
        Assert.Equal(New Point(100, 75), child.Location)
    End Sub

    <Fact>
    Public Sub SetHelpPropertyGivesControlItsKeyword()
        Dim hp As New HelpProvider, b As New Button
        Win32Utils.SetHelpProperty(b, hp, "topic")
        Assert.Equal("topic", hp.GetHelpKeyword(b))
        Assert.True(hp.GetShowHelp(b))
    End Sub

    <Fact>
    Public Sub GetImageMakesBitmapFromPngBytes()
        Dim ms As New MemoryStream
        Dim data As Object
        Using bmp As New Bitmap(3, 2)
            bmp.Save(ms, Imaging.ImageFormat.Png)
        End Using
        data = ms.ToArray()
        Assert.Equal(New Size(3, 2), Win32Utils.GetImage(data).Size)
    End Sub

    <Fact>
    Public Sub GetKeyNumberGivesKeyCodeWithoutModifiersHeld()
        ' Keys.F1 is 112; the Shift flag combined into the key data must not appear in the result.
        Assert.Equal(112, Win32Utils.GetKeyNumber(Nothing, New KeyEventArgs(Keys.F1 Or Keys.Shift)))
    End Sub
End Class
