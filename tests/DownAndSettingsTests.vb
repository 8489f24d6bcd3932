''' <summary>
''' Checks that a new clsDown starts with empty Update and Pay lists, that an added update's VerDown
''' is empty while clsPay keeps its second constructor argument as VerDown, and that reloading the
''' settings keeps the shared default instance.
''' </summary>
Public Class DownAndSettingsTests

    <Fact>
    Public Sub clsDownStartsWithEmptyListsAndEmptyFields()
        Dim down As New clsDown
        Assert.Empty(down.Update)
        Assert.Empty(down.Pay)
        down.Update.Add(New clsDown.clsUpdate With {.Name = "Base"})
        down.Pay.Add(New clsDown.clsPay("Extra", "2.1"))
        Assert.Equal("", down.Update(0).VerDown)
        Assert.Equal("2.1", down.Pay(0).VerDown)
    End Sub

    <Fact>
    Public Sub MySettingsLoads()
        Dim settings As Global.EcUpdate.My.MySettings = Global.EcUpdate.My.MySettings.Default
        settings.Reload()
        Assert.Same(settings, Global.EcUpdate.My.MySettings.Default)
    End Sub

End Class
