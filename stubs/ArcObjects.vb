' Stand-in for ArcMap's ArcObjects interfaces (ESRI.ArcGIS.* and stdole.IUnknown): only the
' members the plug-in calls, in the namespaces its Imports name. ArcMap itself is not to be had.

Namespace stdole
    Public Interface IUnknown
    End Interface
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Enum esriUnits
        esriUnknownUnits = 0
        esriInches = 1
        esriPoints = 2
        esriFeet = 3
        esriYards = 4
        esriMiles = 5
        esriNauticalMiles = 6
        esriMillimeters = 7
        esriCentimeters = 8
        esriMeters = 9
        esriKilometers = 10
        esriDecimalDegrees = 11
        esriDecimeters = 12
    End Enum

    ''' <summary>
    ''' This interface is a plain .NET interface and carries no ComImport or Guid attribute, unlike
    ''' the ESRI interop interfaces, which do; the same holds for every interface in this stub, so a
    ''' live ArcMap object could not be cast to any of them.
    ''' </summary>
    Public Interface IExtension
        ReadOnly Property Name() As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
    End Interface

    Public Interface IUID
        Property Value() As Object
        Sub Generate()
    End Interface

    Public Interface IPropertySet
        ReadOnly Property Count() As Integer
        Function GetProperty(ByVal name As String) As Object
        Sub SetProperty(ByVal name As String, ByVal value As Object)
        Sub GetAllProperties(ByRef names As Object, ByRef values As Object)
    End Interface

    Public Interface IClone
        Function Clone() As IClone
    End Interface

    Public Interface IAnimationProgressor
        Sub Show()
        Sub [Step]()
        Sub Play(Optional ByVal startFrame As Integer = 0, Optional ByVal endFrame As Integer = -1, Optional ByVal repeat As Integer = -1)
        Sub [Stop]()
        Sub Hide()
    End Interface

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
        ReadOnly Property ProgressAnimation() As IAnimationProgressor
    End Interface

    Public Interface IUnitConverter
        Function ConvertUnits(ByVal value As Double, ByVal inUnits As esriUnits, ByVal outUnits As esriUnits) As Double
    End Interface

    Public Interface IName
    End Interface

    Public Interface IGenerateStatistics
        Sub Reset(Optional ByVal simpleStats As Boolean = True)
        Property SimpleStats() As Boolean
        Property Sample() As Boolean
        Sub AddValue(ByVal value As Double)
    End Interface

    Public Interface IStatisticsResults
        ReadOnly Property Count() As Integer
        ReadOnly Property Sum() As Double
        ReadOnly Property Mean() As Double
        ReadOnly Property Minimum() As Double
        ReadOnly Property Maximum() As Double
        ReadOnly Property StandardDeviation() As Double
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Interface ISpatialReference
        ReadOnly Property Name() As String
    End Interface

    Public Interface IGeometry
        Property SpatialReference() As ISpatialReference
        ReadOnly Property Envelope() As IEnvelope
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X() As Double
        Property Y() As Double
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        ReadOnly Property LowerLeft() As IPoint
        ReadOnly Property UpperRight() As IPoint
    End Interface

    Public Interface IPolygon
        Inherits IGeometry
    End Interface

    Public Interface ISegmentCollection
        Sub SetRectangle(ByVal envelope As IEnvelope)
    End Interface

    Public Interface ITransform2D
        Sub Move(ByVal dx As Double, ByVal dy As Double)
        Sub Scale(ByVal origin As IPoint, ByVal sx As Double, ByVal sy As Double)
        Sub Rotate(ByVal origin As IPoint, ByVal rotationAngle As Double)
    End Interface

    Public Interface IArea
        ReadOnly Property Centroid() As IPoint
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Display
    Public Structure tagRECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    Public Interface IDisplayTransformation
        Property Rotation() As Double
        ReadOnly Property Units() As ESRI.ArcGIS.esriSystem.esriUnits
        Sub TransformRect(ByVal mapRect As ESRI.ArcGIS.Geometry.IEnvelope, ByRef deviceRect As tagRECT, ByVal options As Integer)
    End Interface

    Public Interface IDisplay
        ReadOnly Property DisplayTransformation() As IDisplayTransformation
    End Interface

    Public Interface IScreenDisplay
        Inherits IDisplay
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    ''' <summary>
    ''' The ESRI enumeration goes on past Blob with Raster, GUID, GlobalID and XML. Only the first
    ''' nine members appear here, and their values match the library's.
    ''' </summary>
    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeBlob = 8
    End Enum

    ''' <summary>
    ''' The library's esriSpatialRelEnum has further relations between 1 and 8, such as Touches,
    ''' Overlaps and Within. Only these two are declared here, with the library's values.
    ''' </summary>
    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects = 1
        esriSpatialRelContains = 8
    End Enum

    Public Interface IField
        ReadOnly Property Name() As String
        ReadOnly Property AliasName() As String
        ReadOnly Property Type() As esriFieldType
        ReadOnly Property Length() As Integer
        ReadOnly Property Precision() As Integer
        ReadOnly Property Scale() As Integer
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount() As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
    End Interface

    Public Interface IRow
        ReadOnly Property OID() As Integer
        ''' <summary>
        ''' In ArcObjects, Value on IRow is a read-write indexed property. Here it is read-only, so
        ''' code built against this stub cannot assign field values through it.
        ''' </summary>
        ReadOnly Property Value(ByVal index As Integer) As Object
    End Interface

    Public Interface IFeature
        Inherits IRow
        ReadOnly Property ShapeCopy() As ESRI.ArcGIS.Geometry.IGeometry
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IQueryFilter
        Property WhereClause() As String
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry() As ESRI.ArcGIS.Geometry.IGeometry
        Property GeometryField() As String
        Property SpatialRel() As esriSpatialRelEnum
    End Interface

    Public Interface ITable
        ReadOnly Property Fields() As IFields
        Function FindField(ByVal name As String) As Integer
        Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As ICursor
        Function GetRow(ByVal oid As Integer) As IRow
    End Interface

    Public Interface IFeatureClass
        ReadOnly Property ShapeFieldName() As String
        Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count() As Integer
        Sub Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean, ByRef cursor As ICursor)
    End Interface

    Public Interface IDatasetName
        ReadOnly Property Name() As String
        ReadOnly Property Category() As String
    End Interface

    Public Interface IRelQueryTable
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Carto
    ''' <summary>
    ''' Only the graphics phase of the library's draw-phase enumeration is declared here, with its
    ''' real value of 8. The library also has background, geography and selection phases.
    ''' </summary>
    Public Enum esriViewDrawPhase
        esriViewGraphics = 8
    End Enum

    Public Interface ILayer
        Property Name() As String
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        ReadOnly Property FeatureClass() As ESRI.ArcGIS.Geodatabase.IFeatureClass
    End Interface

    Public Interface IFeatureRenderer
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        ReadOnly Property Renderer() As IFeatureRenderer
    End Interface

    Public Interface IFeatureLayerDefinition
        ReadOnly Property DefinitionExpression() As String
        ReadOnly Property DefinitionSelectionSet() As ESRI.ArcGIS.Geodatabase.ISelectionSet
    End Interface

    Public Interface IFeatureSelection
        ReadOnly Property SelectionSet() As ESRI.ArcGIS.Geodatabase.ISelectionSet
    End Interface

    Public Interface ILayerExtensions
        ReadOnly Property ExtensionCount() As Integer
        ReadOnly Property Extension(ByVal index As Integer) As Object
        Sub AddExtension(ByVal extension As Object)
        Sub RemoveExtension(ByVal index As Integer)
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count() As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Interface IEnumLayer
        Sub Reset()
        Function [Next]() As ILayer
    End Interface

    Public Interface IDisplayTable
        ReadOnly Property DisplayTable() As ESRI.ArcGIS.Geodatabase.ITable
    End Interface

    Public Interface IDataLayer
        ReadOnly Property DataSourceName() As ESRI.ArcGIS.esriSystem.IName
    End Interface

    Public Interface IAttributeTable
    End Interface

    Public Interface IActiveView
        ReadOnly Property ScreenDisplay() As ESRI.ArcGIS.Display.IScreenDisplay
        ReadOnly Property Extent() As ESRI.ArcGIS.Geometry.IEnvelope
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As ESRI.ArcGIS.Geometry.IEnvelope)
    End Interface

    Public Interface IMap
        ReadOnly Property Name() As String
        ReadOnly Property LayerCount() As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        ReadOnly Property Layers(Optional ByVal uid As ESRI.ArcGIS.esriSystem.IUID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer
        ReadOnly Property SpatialReference() As ESRI.ArcGIS.Geometry.ISpatialReference
        ReadOnly Property MapScale() As Double
    End Interface

    Public Interface IMaps
        ReadOnly Property Count() As Integer
        ReadOnly Property Item(ByVal index As Integer) As IMap
    End Interface

    Public Interface IPageLayout
    End Interface

    Public Interface IElement
        Property Geometry() As ESRI.ArcGIS.Geometry.IGeometry
    End Interface

    Public Interface IElementProperties
    End Interface

    Public Interface IFrameElement
    End Interface

    Public Interface IMapFrame
        ReadOnly Property Map() As IMap
    End Interface

    Public Interface IEnumElement
        Sub Reset()
        Function [Next]() As IElement
    End Interface

    Public Interface IGroupElement
        ReadOnly Property ElementCount() As Integer
        ReadOnly Property Element(ByVal index As Integer) As IElement
    End Interface

    Public Interface ITextElement
    End Interface

    Public Interface IGraphicsContainer
        Sub Reset()
        Function [Next]() As IElement
        Function FindFrame(ByVal frameObject As Object) As Object
    End Interface

    Public Interface IMapSurround
    End Interface

    Public Interface IMapSurroundFrame
        ReadOnly Property MapSurround() As IMapSurround
    End Interface

    Public Interface ILegend
        Inherits IMapSurround
        Sub Refresh()
        Sub QueryBounds(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal oldBounds As ESRI.ArcGIS.Geometry.IEnvelope, ByVal newBounds As ESRI.ArcGIS.Geometry.IEnvelope)
    End Interface

    Public Interface ISimpleRenderer
        Property Label() As String
    End Interface

    Public Interface IUniqueValueRenderer
        ReadOnly Property FieldCount() As Integer
        ReadOnly Property Field(ByVal index As Integer) As String
        ReadOnly Property ValueCount() As Integer
        ReadOnly Property Value(ByVal index As Integer) As String
        Property Label(ByVal classValue As String) As String
        Property DefaultLabel() As String
        ReadOnly Property UseDefaultSymbol() As Boolean
    End Interface

    Public Interface IClassBreaksRenderer
        ReadOnly Property Field() As String
        ReadOnly Property BreakCount() As Integer
        ReadOnly Property Break(ByVal index As Integer) As Double
        Property Label(ByVal index As Integer) As String
        ReadOnly Property MinimumBreak() As Double
    End Interface

    Public Interface IBivariateRenderer
        ReadOnly Property MainRenderer() As IFeatureRenderer
        Sub CreateLegend()
    End Interface

    Public Interface IRendererClasses
        ReadOnly Property ClassCount() As Integer
        ReadOnly Property [Class](ByVal index As Integer) As String
        ReadOnly Property WhereClause(ByVal index As Integer, ByVal table As ESRI.ArcGIS.Geodatabase.ITable) As String
    End Interface
End Namespace

Namespace ESRI.ArcGIS.Framework
    Public Interface IMouseCursor
        Sub SetCursor(ByVal cursor As Object)
    End Interface

    Public Interface ICommandItem
    End Interface

    Public Interface ICommandBar
        Function Add(ByVal identifier As Object, Optional ByVal index As Object = Nothing) As ICommandItem
    End Interface

    Public Interface ICommandBars
        Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars() As ICommandBars
    End Interface

    Public Interface IDocumentDirty
        Sub SetDirty()
    End Interface

    Public Interface IApplication
        ReadOnly Property Document() As IDocument
        ReadOnly Property StatusBar() As ESRI.ArcGIS.esriSystem.IStatusBar
    End Interface
End Namespace

Namespace ESRI.ArcGIS.ArcMapUI
    Public Interface IMxApplication
    End Interface

    Public Interface IContentsView
        Property SelectedItem() As Object
        Property ContextItem() As Object
        Sub Refresh(ByVal item As Object)
    End Interface

    Public Interface IMxDocument
        ReadOnly Property ActiveView() As ESRI.ArcGIS.Carto.IActiveView
        ReadOnly Property PageLayout() As ESRI.ArcGIS.Carto.IPageLayout
        ReadOnly Property Maps() As ESRI.ArcGIS.Carto.IMaps
        ReadOnly Property CurrentContentsView() As IContentsView
    End Interface

    Public Delegate Sub IDocumentEvents_NewDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_OpenDocumentEventHandler()

    Public Interface IDocumentEvents_Event
        Event NewDocument As IDocumentEvents_NewDocumentEventHandler
        Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler
    End Interface
End Namespace
