Imports DrasaRa
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports Microsoft.Win32

Public Class PluginTests
    Private ReadOnly S As New Session

    ''' <summary>
    ''' Looks for the current user's COM class key under the type's GUID. The category counts as
    ''' registered only if that subkey exists.
    ''' </summary>
    Private Shared Function InCategory(ByVal type As Type, ByVal category As String) As Boolean
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Classes\CLSID\{" & type.GUID.ToString() & "}\Implemented Categories\" & category)
            Return key IsNot Nothing
        End Using
    End Function

    <Fact>
    Public Sub RegistrationPutsEachClassInItsCategory()
        ' Each class writes its own registration. The categories are then checked, and the
        ' extension is unregistered to confirm its category key is removed.
        LegendLabeler.RegisterFunction(GetType(LegendLabeler))
        DeleteLegendLabelerProperties.RegisterFunction(GetType(DeleteLegendLabelerProperties))
        clsExtension.RegisterFunction(GetType(clsExtension))
        Assert.True(InCategory(GetType(LegendLabeler), "MxCommands"))
        Assert.True(InCategory(GetType(DeleteLegendLabelerProperties), "MxCommands"))
        Assert.True(InCategory(GetType(clsExtension), "MxExtension"))
        clsExtension.UnregisterFunction(GetType(clsExtension))
        Assert.False(InCategory(GetType(clsExtension), "MxExtension"))
    End Sub

    <Fact>
    Public Sub ExtensionLeavesTheContextMenuAsItIsAtTheViewerTier()
        Dim extension As New clsExtension
        Dim app As Object = New MxApplication
        ' Startup runs before any document opens. The map opened afterwards must leave the feature
        ' layer context menu without added items.
        extension.Startup(app)
        Assert.Equal("DrasaRa", extension.Name)
        CType(app, MxApplication).NewDocument()
        CType(app, MxApplication).OpenDocument(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "test.map"))
        Dim menu As CommandBar = CType(CType(app, MxApplication).Document.CommandBars.Find(New UID With {.Value = "esriArcMapUI.FeatureLayerContextMenu"}), CommandBar)
        Assert.Empty(menu.Items)
        ' Shutdown runs last, so the extension releases the application it was started with.
        extension.Shutdown()
    End Sub

    <Fact>
    Public Sub LegendLabelerIsDisabledAtTheViewerTier()
        Dim command As New LegendLabeler
        command.OnCreate(S.App)
        ' The labeling command stays disabled at the viewer tier, while the delete-properties
        ' command stays enabled.
        Assert.False(command.Enabled)
        Dim delete As New DeleteLegendLabelerProperties
        delete.OnCreate(S.App)
        Assert.True(delete.Enabled)
    End Sub
End Class
