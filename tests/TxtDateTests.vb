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
        Dim message As String = control.Text
        Assert.Equal("Fuck You - Deja de Truchar", message)
        Assert.False(control.Enabled)

        control.SetText("01022024")
        Assert.Equal(message, control.Text)
        Assert.Equal("0", control.Cuenta)
        Assert.Equal(0L, control.NivelCuenta)
    End Sub

End Class
