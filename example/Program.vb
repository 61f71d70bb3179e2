Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports DrasaRa

''' <summary>
''' Does ArcMap's part and no more: installs the plug-in, starts the extension, opens the map
''' document named on the command line, selects its first layer, creates the two commands, clicks
''' the command named on the command line if it is enabled, and prints each layer's labels.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: Example.exe MAPDOCUMENT [LegendLabeler|DeleteLegendLabelerProperties]")
            Return 2
        End If
        ' An install runs each COM class's registration function.
        clsExtension.RegisterFunction(GetType(clsExtension))
        LegendLabeler.RegisterFunction(GetType(LegendLabeler))
        DeleteLegendLabelerProperties.RegisterFunction(GetType(DeleteLegendLabelerProperties))

        Dim app As New MxApplication
        Dim extension As New clsExtension
        Dim initializationData As Object = app
        extension.Startup(initializationData)
        app.OpenDocument(args(0))
        Dim doc As MxDocument = CType(app.Document, MxDocument)
        doc.CurrentContentsView.SelectedItem = doc.FocusMap.Layer(0)

        Dim commands As New List(Of BaseCommand) From {New LegendLabeler, New DeleteLegendLabelerProperties}
        For Each command As BaseCommand In commands
            command.OnCreate(app)
            Console.WriteLine("{0} enabled: {1}", command.Caption, command.Enabled)
        Next
        Dim menu As CommandBar = CType(doc.CommandBars.Find(New UID With {.Value = "esriArcMapUI.FeatureLayerContextMenu"}), CommandBar)
        Console.WriteLine("Feature layer context menu: [{0}]", String.Join(", ", menu.Items))
        If args.Length > 1 Then
            Dim named As BaseCommand = commands.First(Function(c) c.GetType().Name = args(1))
            If named.Enabled Then named.OnClick() Else Console.WriteLine("{0} is disabled and is not clicked.", named.Caption)
        End If

        For Each layer As FeatureLayer In doc.FocusMap.LayerList
            Console.WriteLine("Layer {0}:", layer.Name)
            For Each label As String In layer.LegendLabels()
                Console.WriteLine("  label: {0}", label.Replace(vbCrLf, " / "))
            Next
            For Each properties As IPropertySet In layer.Extensions.OfType(Of IPropertySet)()
                Dim names As Object = Nothing, values As Object = Nothing
                properties.GetAllProperties(names, values)
                For i As Integer = 0 To properties.Count - 1
                    Console.WriteLine("  property: {0} = {1}", names(i), values(i))
                Next
            Next
        Next
        extension.Shutdown()
        Return 0
    End Function
End Module
