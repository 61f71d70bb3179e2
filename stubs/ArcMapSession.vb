' Stand-in for ArcMap itself (the host): the application, its document read from a plain text map
' document of this stand-in's own (see README.md), the map, its layers, the page layout with the
' map frame and the legend, and the display transformations between page, device and map.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Namespace ESRI.ArcGIS.Geometry
    Public Class SpatialReference
        Implements ISpatialReference
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name() As String Implements ISpatialReference.Name
    End Class
End Namespace

Namespace ESRI.ArcGIS.Display
    ''' <summary>Maps world bounds (page or map units) onto a device rectangle in pixels.</summary>
    Public Class DisplayTransformation
        Implements IDisplayTransformation, IScreenDisplay
        Public Bounds As Envelope
        Public Device As tagRECT
        Private ReadOnly m_units As esriUnits
        Public Sub New(ByVal bounds As Envelope, ByVal device As tagRECT, ByVal units As esriUnits)
            Me.Bounds = bounds : Me.Device = device : m_units = units
        End Sub
        Public Property Rotation() As Double Implements IDisplayTransformation.Rotation
        Public ReadOnly Property Units() As esriUnits Implements IDisplayTransformation.Units
            Get
                Return m_units
            End Get
        End Property
        Public ReadOnly Property DisplayTransformation() As IDisplayTransformation Implements IDisplay.DisplayTransformation
            Get
                Return Me
            End Get
        End Property
        ''' <summary>Option 8 fills the device rectangle from the envelope; option 4 the envelope from the rectangle.</summary>
        Public Sub TransformRect(ByVal mapRect As IEnvelope, ByRef deviceRect As tagRECT, ByVal options As Integer) Implements IDisplayTransformation.TransformRect
            Dim env As Envelope = CType(mapRect, Envelope)
            Dim sx As Double = (Device.right - Device.left) / (Bounds.XMax - Bounds.XMin)
            Dim sy As Double = (Device.bottom - Device.top) / (Bounds.YMax - Bounds.YMin)
            ' Only the direction bits 8 and 4 are read, and the position and size bits 1 and 2 are
            ' ignored, whereas ArcObjects transforms only what those bits ask for.
            If (options And 8) <> 0 Then
                deviceRect.left = CInt(Math.Round(Device.left + (env.XMin - Bounds.XMin) * sx))
                deviceRect.right = CInt(Math.Round(Device.left + (env.XMax - Bounds.XMin) * sx))
                deviceRect.top = CInt(Math.Round(Device.top + (Bounds.YMax - env.YMax) * sy))
                deviceRect.bottom = CInt(Math.Round(Device.top + (Bounds.YMax - env.YMin) * sy))
            ElseIf (options And 4) <> 0 Then
                env.PutCoords(Bounds.XMin + (deviceRect.left - Device.left) / sx, Bounds.YMax - (deviceRect.bottom - Device.top) / sy,
                              Bounds.XMin + (deviceRect.right - Device.left) / sx, Bounds.YMax - (deviceRect.top - Device.top) / sy)
            End If
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Class FeatureLayer
        Implements IGeoFeatureLayer, IFeatureLayerDefinition, IFeatureSelection, IDisplayTable, IDataLayer, ILayerExtensions, stdole.IUnknown
        Public Property Name() As String Implements ILayer.Name
        Public Property FeatureClass() As IFeatureClass Implements IFeatureLayer.FeatureClass
        Public Property Renderer() As IFeatureRenderer Implements IGeoFeatureLayer.Renderer
        Public Property DefinitionExpression() As String = "" Implements IFeatureLayerDefinition.DefinitionExpression
        Public Property DefinitionSelectionSet() As ISelectionSet Implements IFeatureLayerDefinition.DefinitionSelectionSet
        Public Property SelectionSet() As ISelectionSet Implements IFeatureSelection.SelectionSet
        Public Property DisplayTable() As ITable Implements IDisplayTable.DisplayTable
        Public Property DataSourceName() As IName Implements IDataLayer.DataSourceName
        Public ReadOnly Extensions As New List(Of Object)

        Public ReadOnly Property ExtensionCount() As Integer Implements ILayerExtensions.ExtensionCount
            Get
                Return Extensions.Count
            End Get
        End Property
        Public ReadOnly Property Extension(ByVal index As Integer) As Object Implements ILayerExtensions.Extension
            Get
                Return Extensions(index)
            End Get
        End Property
        Public Sub AddExtension(ByVal ext As Object) Implements ILayerExtensions.AddExtension
            Extensions.Add(ext)
        End Sub
        Public Sub RemoveExtension(ByVal index As Integer) Implements ILayerExtensions.RemoveExtension
            Extensions.RemoveAt(index)
        End Sub

        ''' <summary>The labels the legend shows for this layer, class by class.</summary>
        Public Function LegendLabels() As List(Of String)
            If TypeOf Renderer Is ISimpleRenderer Then Return New List(Of String) From {CType(Renderer, ISimpleRenderer).Label}
            Dim r As IFeatureRenderer = Renderer
            If TypeOf r Is IBivariateRenderer Then r = CType(r, IBivariateRenderer).MainRenderer
            Dim labels As New List(Of String)
            If TypeOf r Is IRendererClasses Then
                For i As Integer = 0 To CType(r, IRendererClasses).ClassCount - 1
                    labels.Add(CType(r, IRendererClasses).Class(i))
                Next
            End If
            Return labels
        End Function
    End Class

    Public Class EnumLayer
        Implements IEnumLayer
        Private ReadOnly m_layers As List(Of ILayer)
        Private m_next As Integer
        Public Sub New(ByVal layers As IEnumerable(Of ILayer))
            m_layers = layers.ToList()
        End Sub
        Public Sub Reset() Implements IEnumLayer.Reset
            m_next = 0
        End Sub
        Public Function [Next]() As ILayer Implements IEnumLayer.Next
            If m_next >= m_layers.Count Then Return Nothing
            m_next += 1
            Return m_layers(m_next - 1)
        End Function
    End Class

    ''' <summary>A view: its display transformation, and how often it was asked to redraw.</summary>
    Public MustInherit Class ActiveView
        Implements IActiveView
        Public Display As DisplayTransformation
        Public Refreshes As Integer
        Public ReadOnly Property ScreenDisplay() As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return Display
            End Get
        End Property
        Public ReadOnly Property Extent() As IEnvelope Implements IActiveView.Extent
            Get
                Return CType(Display.Bounds.Clone(), IEnvelope)
            End Get
        End Property
        ''' <summary>
        ''' Nothing is drawn: each call only adds one to Refreshes, whatever its phase, data or
        ''' envelope, while ArcObjects redraws that phase within the envelope.
        ''' </summary>
        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
            Refreshes += 1
        End Sub
    End Class

    Public Class Map
        Inherits ActiveView
        Implements IMap
        Public Property Name() As String = "Layers" Implements IMap.Name
        Public ReadOnly LayerList As New List(Of ILayer)
        Public Property SpatialReference() As ISpatialReference Implements IMap.SpatialReference
        ''' <summary>The map series index layer, or Nothing.</summary>
        Public IndexLayer As FeatureLayer

        Public ReadOnly Property LayerCount() As Integer Implements IMap.LayerCount
            Get
                Return LayerList.Count
            End Get
        End Property
        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return LayerList(index)
            End Get
        End Property
        ''' <summary>This map holds feature layers only, so every UID asks for all of them.</summary>
        Public ReadOnly Property Layers(Optional ByVal uid As IUID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer Implements IMap.Layers
            Get
                Return New EnumLayer(LayerList)
            End Get
        End Property
        ''' <summary>Map units on the ground per page unit in the frame.</summary>
        Public ReadOnly Property MapScale() As Double Implements IMap.MapScale
            Get
                Dim ground As Double = New UnitConverter().ConvertUnits(Display.Bounds.XMax - Display.Bounds.XMin, Display.Units, esriUnits.esriInches)
                Return ground / ((Display.Device.right - Display.Device.left) / PageLayout.PixelsPerInch)
            End Get
        End Property
    End Class

    Public Class Maps
        Implements IMaps
        Public ReadOnly List As New List(Of IMap)
        Public ReadOnly Property Count() As Integer Implements IMaps.Count
            Get
                Return List.Count
            End Get
        End Property
        Public ReadOnly Property Item(ByVal index As Integer) As IMap Implements IMaps.Item
            Get
                Return List(index)
            End Get
        End Property
    End Class

    Public Class MapFrame
        Implements IMapFrame, IElement, IFrameElement
        Public Sub New(ByVal map As Map, ByVal onPage As Envelope)
            Me.Map = map : Geometry = onPage
        End Sub
        Public ReadOnly Property Map() As IMap Implements IMapFrame.Map
        Public Property Geometry() As IGeometry Implements IElement.Geometry
    End Class

    Public Class Legend
        Implements ILegend
        ''' <summary>
        ''' Every row counts as this fixed height, so the legend's height is only its row count
        ''' times 0.25 (eight rows give 2 inches), whereas ArcObjects sizes a legend from its actual
        ''' text and patches.
        ''' </summary>
        Public Const RowHeight As Double = 0.25
        Private ReadOnly m_map As Map
        ''' <summary>The rows as the last Refresh drew them: each layer's name, then its labels.</summary>
        Public ReadOnly Items As New List(Of String)
        Public Sub New(ByVal map As Map)
            m_map = map
            Refresh()
        End Sub
        Public Sub Refresh() Implements ILegend.Refresh
            Items.Clear()
            For Each layer As FeatureLayer In m_map.LayerList.OfType(Of FeatureLayer)()
                Items.Add(layer.Name)
                Items.AddRange(layer.LegendLabels().SelectMany(Function(l) l.Split({vbCrLf, vbLf}, StringSplitOptions.None)))
            Next
        End Sub
        ''' <summary>Keeps the top left corner and width; the height fits the rows.</summary>
        Public Sub QueryBounds(ByVal display As IDisplay, ByVal oldBounds As IEnvelope, ByVal newBounds As IEnvelope) Implements ILegend.QueryBounds
            Dim old As Envelope = CType(oldBounds, Envelope)
            CType(newBounds, Envelope).PutCoords(old.XMin, old.YMax - Items.Count * RowHeight, old.XMax, old.YMax)
        End Sub
    End Class

    Public Class MapSurroundFrame
        Implements IMapSurroundFrame, IElement
        Public Sub New(ByVal surround As IMapSurround, ByVal onPage As Envelope)
            MapSurround = surround : Geometry = onPage
        End Sub
        Public ReadOnly Property MapSurround() As IMapSurround Implements IMapSurroundFrame.MapSurround
        Public Property Geometry() As IGeometry Implements IElement.Geometry
    End Class

    ''' <summary>The page (in inches) and its elements.</summary>
    Public Class PageLayout
        Inherits ActiveView
        Implements IPageLayout, IGraphicsContainer
        Public Const PixelsPerInch As Double = 96
        Public ReadOnly Elements As New List(Of IElement)
        Private m_next As Integer

        Public Sub New(ByVal width As Double, ByVal height As Double)
            Display = New DisplayTransformation(New Envelope(0, 0, width, height), New tagRECT With {.right = CInt(width * PixelsPerInch), .bottom = CInt(height * PixelsPerInch)}, esriUnits.esriInches)
        End Sub
        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_next = 0
        End Sub
        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If m_next >= Elements.Count Then Return Nothing
            m_next += 1
            Return Elements(m_next - 1)
        End Function
        Public Function FindFrame(ByVal frameObject As Object) As Object Implements IGraphicsContainer.FindFrame
            ' Only map frames are searched, so a map surround gives Nothing here, whereas the
            ' FindFrame of ArcObjects also finds the frame that holds a map surround such as a
            ' legend.
            Return Elements.OfType(Of MapFrame)().FirstOrDefault(Function(f) f.Map Is frameObject)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework
    Public Class CommandBar
        Implements ICommandBar, ICommandItem
        ''' <summary>The UID values of the commands added, in order.</summary>
        Public ReadOnly Items As New List(Of String)
        ''' <summary>
        ''' The index is ignored and the item always goes to the end, and Nothing is returned, where
        ''' ArcObjects inserts at the given index and returns the new command item.
        ''' </summary>
        Public Function Add(ByVal identifier As Object, Optional ByVal index As Object = Nothing) As ICommandItem Implements ICommandBar.Add
            Items.Add(CStr(CType(identifier, IUID).Value))
            Return Nothing
        End Function
    End Class

    Public Class CommandBars
        Implements ICommandBars
        Public ReadOnly Bars As New Dictionary(Of String, CommandBar)(StringComparer.OrdinalIgnoreCase) From {{"esriArcMapUI.FeatureLayerContextMenu", New CommandBar}}
        ''' <summary>
        ''' Only the feature layer context menu is known here, so any other UID gives Nothing, and
        ''' noRecurse and noCreate are ignored.
        ''' </summary>
        Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
            Dim bar As CommandBar = Nothing
            Bars.TryGetValue(CStr(CType(identifier, IUID).Value), bar)
            Return bar
        End Function
    End Class

    Public Class AnimationProgressor
        Implements IAnimationProgressor
        Public Visible, Playing As Boolean
        Public Steps As Integer
        Public Sub Show() Implements IAnimationProgressor.Show
            Visible = True
        End Sub
        Public Sub [Step]() Implements IAnimationProgressor.Step
            Steps += 1
        End Sub
        ''' <summary>
        ''' The frame range and repeat count are ignored, and the call only sets Playing.
        ''' </summary>
        Public Sub Play(Optional ByVal startFrame As Integer = 0, Optional ByVal endFrame As Integer = -1, Optional ByVal repeat As Integer = -1) Implements IAnimationProgressor.Play
            Playing = True
        End Sub
        Public Sub [Stop]() Implements IAnimationProgressor.Stop
            Playing = False
        End Sub
        Public Sub Hide() Implements IAnimationProgressor.Hide
            Visible = False
        End Sub
    End Class

    Public Class StatusBar
        Implements IStatusBar
        Private ReadOnly m_messages As New Dictionary(Of Integer, String)
        Private ReadOnly m_progress As New AnimationProgressor
        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Dim text As String = ""
                m_messages.TryGetValue(pane, text)
                Return text
            End Get
            Set(ByVal text As String)
                m_messages(pane) = text
            End Set
        End Property
        Public ReadOnly Property ProgressAnimation() As IAnimationProgressor Implements IStatusBar.ProgressAnimation
            Get
                Return m_progress
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.ArcMapUI
    Public Class ContentsView
        Implements IContentsView
        Public Property SelectedItem() As Object Implements IContentsView.SelectedItem
        Public Property ContextItem() As Object Implements IContentsView.ContextItem
        Public Refreshes As Integer
        ''' <summary>
        ''' The item is ignored and nothing is redrawn; the call only adds one to Refreshes.
        ''' </summary>
        Public Sub Refresh(ByVal item As Object) Implements IContentsView.Refresh
            Refreshes += 1
        End Sub
    End Class

    Public Class MxDocument
        Implements IDocument, IMxDocument, IDocumentDirty, IDocumentEvents_Event
        Public Event NewDocument As IDocumentEvents_NewDocumentEventHandler Implements IDocumentEvents_Event.NewDocument
        Public Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler Implements IDocumentEvents_Event.OpenDocument
        Private ReadOnly m_bars As New CommandBars
        Private ReadOnly m_contents As New ContentsView
        Private m_maps As Maps
        Private m_layout As PageLayout
        Public Dirty As Boolean

        Public Sub New()
            Load(New String() {})
        End Sub

        Public ReadOnly Property CommandBars() As ICommandBars Implements IDocument.CommandBars
            Get
                Return m_bars
            End Get
        End Property
        Public ReadOnly Property ActiveView() As IActiveView Implements IMxDocument.ActiveView
            Get
                ' This is always the page layout, which ArcMap gives only in layout view; in data
                ' view its ActiveView is the focus map.
                Return m_layout
            End Get
        End Property
        Public ReadOnly Property PageLayout() As IPageLayout Implements IMxDocument.PageLayout
            Get
                Return m_layout
            End Get
        End Property
        Public ReadOnly Property Maps() As IMaps Implements IMxDocument.Maps
            Get
                Return m_maps
            End Get
        End Property
        Public ReadOnly Property CurrentContentsView() As IContentsView Implements IMxDocument.CurrentContentsView
            Get
                Return m_contents
            End Get
        End Property
        Public ReadOnly Property FocusMap() As Map
            Get
                ' This is always the first map, and here the only one, whereas in ArcMap the focus
                ' map can be set to any data frame of the document.
                Return CType(m_maps.List(0), Map)
            End Get
        End Property
        Public Sub SetDirty() Implements IDocumentDirty.SetDirty
            Dirty = True
        End Sub

        ''' <summary>An empty document: one map without layers.</summary>
        Friend Sub Clear()
            Load(New String() {})
            RaiseEvent NewDocument()
        End Sub

        Friend Sub Open(ByVal path As String)
            Load(IO.File.ReadAllLines(path), IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)))
            RaiseEvent OpenDocument()
        End Sub

        ''' <summary>
        ''' Reads "key: value" lines. The data frame: map, page (its place on the page in inches),
        ''' extent, rotation, units, legend (its frame on the page) and index (a map series index
        ''' layer's CSV file). Each "layer:" line starts a layer: data, category, renderer, classes,
        ''' definition, definitionset, selected and join (CSV file, layer field, joined field).
        ''' </summary>
        Private Sub Load(ByVal lines As String(), Optional ByVal folder As String = "")
            Dim map As New Map
            Dim frameOnPage As New Envelope(0.5, 0.5, 8, 10.5)
            Dim extent As New Envelope(0, 0, 100, 100)
            Dim legendOnPage As Envelope = Nothing
            Dim units As esriUnits = esriUnits.esriMeters
            Dim rotation As Double = 0
            Dim layers As New List(Of Dictionary(Of String, String))
            Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In lines
                If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") Then Continue For
                Dim key As String = line.Substring(0, line.IndexOf(":"c)).Trim().ToLower()
                Dim value As String = line.Substring(line.IndexOf(":"c) + 1).Trim()
                If key = "layer" Then
                    settings = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    layers.Add(settings)
                ElseIf layers.Count = 0 Then
                    Select Case key
                        Case "map" : map.Name = value
                        Case "page" : frameOnPage = Envelope.Parse(value)
                        Case "extent" : extent = Envelope.Parse(value)
                        Case "legend" : legendOnPage = Envelope.Parse(value)
                        Case "rotation" : rotation = Double.Parse(value, Globalization.CultureInfo.InvariantCulture)
                        Case "units" : units = CType([Enum].Parse(GetType(esriUnits), "esri" & value, True), esriUnits)
                        Case "index" : map.IndexLayer = New FeatureLayer With {.Name = "Index", .FeatureClass = Table.FromCsv(IO.Path.Combine(folder, value))}
                    End Select
                End If
                settings(key) = value
            Next
            ' The page is always 8.5 by 11 inches here, whatever the map document holds, while
            ' ArcMap keeps each document's own page size.
            m_layout = New PageLayout(8.5, 11)
            Dim device As tagRECT
            m_layout.Display.TransformRect(frameOnPage, device, 9)
            map.Display = New DisplayTransformation(extent, device, units) With {.Rotation = rotation}
            ' The spatial reference carries only the name of the units, whereas an ArcObjects
            ' spatial reference describes a full coordinate system.
            map.SpatialReference = New SpatialReference(units.ToString())
            For Each layer As Dictionary(Of String, String) In layers
                map.LayerList.Add(ReadLayer(layer, folder))
            Next
            m_maps = New Maps
            m_maps.List.Add(map)
            m_layout.Elements.Add(New MapFrame(map, frameOnPage))
            If legendOnPage IsNot Nothing Then m_layout.Elements.Add(New MapSurroundFrame(New Legend(map), legendOnPage))
            m_contents.SelectedItem = Nothing
            m_contents.ContextItem = Nothing
            Dirty = False
        End Sub

        Private Shared Function ReadLayer(ByVal settings As Dictionary(Of String, String), ByVal folder As String) As FeatureLayer
            Dim table As Table = Table.FromCsv(IO.Path.Combine(folder, settings("data")))
            Dim category As String = "Shapefile Feature Class"
            settings.TryGetValue("category", category)
            Dim layer As New FeatureLayer With {.Name = settings("layer"), .FeatureClass = table, .DisplayTable = table, .DataSourceName = New DatasetName(table.Name, category)}
            If settings.ContainsKey("join") Then
                Dim join As String() = settings("join").Split(" "c)
                layer.DisplayTable = New JoinedTable(table, Table.FromCsv(IO.Path.Combine(folder, join(0))), join(1), join(2))
            End If
            Dim display As Table = CType(layer.DisplayTable, Table)
            If settings.ContainsKey("definition") Then layer.DefinitionExpression = settings("definition")
            layer.SelectionSet = New SelectionSet(display, ParseOIDs(settings, "selected"))
            If settings.ContainsKey("definitionset") Then layer.DefinitionSelectionSet = New SelectionSet(display, ParseOIDs(settings, "definitionset"))
            Dim classes As String = Nothing
            settings.TryGetValue("classes", classes)
            layer.Renderer = ReadRenderer(settings("renderer").Split(" "c).Where(Function(s) s <> "").ToList(), display, classes)
            Return layer
        End Function

        Private Shared Function ParseOIDs(ByVal settings As Dictionary(Of String, String), ByVal key As String) As IEnumerable(Of Integer)
            If Not settings.ContainsKey(key) Then Return New Integer() {}
            Return settings(key).Split(" "c).Where(Function(s) s <> "").Select(Function(s) Integer.Parse(s))
        End Function

        ''' <summary>
        ''' simple [label] | unique FIELD[,FIELD] [default] | breaks FIELD BREAK... |
        ''' bivariate (unique ... | breaks ...) | dotdensity. A unique value renderer takes its
        ''' classes from the data, or from a "classes:" line (classes split by ";", grouped values by "|").
        ''' </summary>
        Private Shared Function ReadRenderer(ByVal words As List(Of String), ByVal table As Table, ByVal classes As String) As IFeatureRenderer
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Select Case words(0).ToLower()
                Case "simple"
                    Return New SimpleRenderer With {.Label = String.Join(" ", words.Skip(1))}
                Case "unique"
                    Dim r As New UniqueValueRenderer With {.UseDefaultSymbol = words.Contains("default")}
                    r.FieldNames.AddRange(words(1).Split(","c))
                    If classes Is Nothing Then
                        Dim values As IEnumerable(Of String) = table.Data.Rows.Cast(Of DataRow)().Select(Function(row) String.Join(UniqueValueRenderer.FieldDelimiter, r.FieldNames.Select(Function(f) Convert.ToString(row(f), inv))))
                        r.Classes.AddRange(values.Distinct().OrderBy(Function(v) v).Select(Function(v) New List(Of String) From {v}))
                    Else
                        r.Classes.AddRange(classes.Split(";"c).Select(Function(c) c.Split("|"c).Select(Function(v) v.Trim()).ToList()))
                    End If
                    r.ClassLabels.AddRange(r.Classes.Select(Function(c) String.Join(", ", c)))
                    Return r
                Case "breaks"
                    Dim r As New ClassBreaksRenderer With {.Field = words(1)}
                    r.Breaks.AddRange(words.Skip(2).Select(Function(s) Double.Parse(s, inv)))
                    r.MinimumBreak = table.Data.Rows.Cast(Of DataRow)().Min(Function(row) Convert.ToDouble(row(r.Field)))
                    For i As Integer = 0 To r.Breaks.Count - 1
                        r.Labels.Add(If(i = 0, r.MinimumBreak, r.Breaks(i - 1)).ToString(inv) & " - " & r.Breaks(i).ToString(inv))
                    Next
                    Return r
                Case "bivariate"
                    Dim r As New BivariateRenderer With {.MainRenderer = ReadRenderer(words.Skip(1).ToList(), table, classes)}
                    r.CreateLegend()
                    Return r
                Case Else
                    Return New DotDensityRenderer
            End Select
        End Function
    End Class

    ''' <summary>The running application; it starts with a new, empty document.</summary>
    Public Class MxApplication
        Implements ESRI.ArcGIS.Framework.IApplication, IMxApplication
        Private ReadOnly m_document As New MxDocument
        Private ReadOnly m_statusBar As New ESRI.ArcGIS.Framework.StatusBar
        Public ReadOnly Property Document() As IDocument Implements ESRI.ArcGIS.Framework.IApplication.Document
            Get
                Return m_document
            End Get
        End Property
        Public ReadOnly Property StatusBar() As IStatusBar Implements ESRI.ArcGIS.Framework.IApplication.StatusBar
            Get
                Return m_statusBar
            End Get
        End Property
        ''' <summary>Starts a new, empty document, as File > New does.</summary>
        Public Sub NewDocument()
            m_document.Clear()
        End Sub
        ''' <summary>Opens a map document of this stand-in's own, as File > Open does.</summary>
        Public Sub OpenDocument(ByVal path As String)
            m_document.Open(path)
        End Sub
    End Class
End Namespace
