Imports DrasaRa

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LicenseTests
    <Fact>
    Public Sub WithoutAKeyTheTierIsViewerWithAndWithoutPopup()
        ' Passing False expects no popup, so no dialog answer is queued for this call.
        Assert.Equal(FENDEVEXLicense.FENDEVEXViewer, Common_Functions.LicenseLevel(False))
        Dialogs.Answer(Click("OK"))
        Assert.Equal(FENDEVEXLicense.FENDEVEXViewer, Common_Functions.LicenseLevel(True))
        ' Exactly one window opened and was answered by the queued OK click.
        Assert.Single(Dialogs.Captions)
    End Sub
End Class
