''' <summary>
''' Tests TxtDate's static helpers and its start-up check. FilterString keeps only the allowed
''' characters, in their order, and yields Nothing when none survive; Extrae counts from 1, so
''' ("abcdef", 2, 3) gives "bcd". A control built without the marker file keeps its check message
''' and stays disabled. SetText leaves that text, Cuenta "0" and NivelCuenta 0, while TextChanged
''' still fires. A Left key sent by reflection from the text's end moves the caret to 4.
''' </summary>
Public Class TxtDateTests

    <Fact>
    Public Sub FilterStringKeepsValidCharactersInOrderOrReturnsNothing()
        Assert.Equal("12", txtDate.TxtDate.FilterString("1 /2a", "0123456789"))
        Assert.Null(txtDate.TxtDate.FilterString(" /a", "0123456789"))
    End Sub

    <Fact>
    Public Sub ExtraeCountsFromOneLikeMid()
        Assert.Equal("bcd", txtDate.TxtDate.Extrae("abcdef", 2, 3))
    End Sub

    <Fact>
    Public Sub NewControlWithoutTheMarkerFileShowsTheCheckMessageAndStaysDisabled()
        Dim control As New txtDate.TxtDate()
        Dim changes As Integer = 0
        AddHandler control.TextChanged, Sub() changes += 1
        Dim message As String = control.Text
        Assert.Equal("Fuck You - Deja de Truchar", message)
        Assert.False(control.Enabled)

        control.SetText("01022024")
        Assert.Equal(message, control.Text)
        Assert.Equal("0", control.Cuenta)
        Assert.Equal(0L, control.NivelCuenta)
        Assert.True(changes > 0)

        ' Left with the caret past the mask's last slot goes back to the previous field.
        control.SelectionStart = control.Text.Length
        GetType(txtDate.TxtDate).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
            .Invoke(control, {New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Left)})
        Assert.Equal(4, control.SelectionStart)
    End Sub

End Class
