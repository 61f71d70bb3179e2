' Helpers for an ArcMap add-in that update the running application's status bar, find maps, map
' frames and feature layers, tag layers with a generated ID, and convert page-space geometry into
' map space. FindDataFrame resolves a map by name through FindMap and then asks the page layout
' for that map's frame. FindFeatureLayer scans top-level layers and hands group layers to
' FindFeatureLayerInComposite, which recurses. SetUniqueLayerID and GetUniqueLayerID share one
' property key and one search over the layer's extensions. TransformRotatedPageUnitsToMapUnits
' builds on PageUnitsToMapUnits and Deg2Rad, and Option Compare Text makes every string "=" here
' case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Module General_Functions
    ''' <summary>
    ''' Win32 device-capability query; both the device context handle and the result are passed as
    ''' 32-bit integers.
    ''' </summary>
    Public Declare Function GetDeviceCaps Lib "gdi32" (ByVal hDC As Integer, ByVal nIndex As Integer) As Integer

    'Purpose:           Updates or clears the StatusBar
    Public Sub UpdateStatusBar(ByVal sMessage As String, Optional ByVal AnimationOnly As Boolean = False, Optional ByVal ClearStatusBar As Boolean = False, Optional ByVal HourGlass As Boolean = False)
        ' Any failing statement is skipped, so this sub never raises; if no application is
        ' reachable, the status calls below simply have no effect.
        On Error Resume Next
        Dim pApp As IApplication
        Dim appRefObject As Object
        Dim appRefType As System.Type

        ' The running application is fetched anew through the AppRef ProgID on every call rather
        ' than being held in module state.
        appRefType = System.Type.GetTypeFromProgID("esriFramework.AppRef")
        appRefObject = System.Activator.CreateInstance(appRefType)
        pApp = appRefObject

        ' Clearing takes precedence over AnimationOnly, and sMessage is ignored in both of those
        ' branches; for example, UpdateStatusBar("x", True, True) only clears.
        If ClearStatusBar = True Then
            pApp.StatusBar.Message(0) = ""
            pApp.StatusBar.ProgressAnimation.Stop()
            pApp.StatusBar.ProgressAnimation.Hide()
        Else
            If AnimationOnly = True Then
                pApp.StatusBar.ProgressAnimation.Show()
                pApp.StatusBar.ProgressAnimation.Play(0)
            Else
                pApp.StatusBar.Message(0) = sMessage
            End If
        End If

        ' Pumps pending window messages so the status bar repaints while long work continues on
        ' the UI thread.
        System.Windows.Forms.Application.DoEvents()

        Dim pCursor As IMouseCursor
        ' The cursor change is independent of the branches above, and nothing here restores the
        ' previous cursor.
        If HourGlass = True Then
            pCursor = New MouseCursor
            pCursor.SetCursor(2)
        End If

    End Sub

    'Purpose: Return the requested data frame
    Public Function FindDataFrame(ByRef pMXDoc As IMxDocument, ByRef sDataFrameName As String) As IMapFrame
        Dim pFrameElement As IFrameElement
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pMap As IMap

        ' The page layout is used as a graphics container so its frame elements can be searched by
        ' map.
        pGraphicsContainer = pMXDoc.PageLayout
        'FindMap
        pMap = FindMap(pMXDoc, sDataFrameName)
        'Find the frame
        pFrameElement = pGraphicsContainer.FindFrame(pMap)
        ' The result is Nothing when the map has no frame on the layout; otherwise the frame
        ' element is handed back as IMapFrame through implicit conversion.
        If pFrameElement Is Nothing Then Return Nothing
        FindDataFrame = pFrameElement
    End Function

    'Purpose: Return the requested map
    Public Function FindMap(ByRef pDoc As IMxDocument, ByRef sFrameName As String) As IMap
        Dim pTmpMap As IMap
        Dim pMap As IMap

        Dim lCtr As Integer
        'Search for specific map
        For lCtr = 0 To pDoc.Maps.Count - 1
            If pDoc.Maps.Item(lCtr).Name = sFrameName Then
                pTmpMap = pDoc.Maps.Item(lCtr)
                Exit For
            End If
        Next lCtr
        'Test if we found it
        If Not pTmpMap Is Nothing Then
            pMap = pTmpMap
        End If

        FindMap = pMap
    End Function
    ''' <summary>
    ''' Returns the first feature layer whose name matches case-insensitively, searching depth-first
    ''' in layer order, so a match inside an earlier group layer beats a later top-level layer;
    ''' returns Nothing when none matches.
    ''' </summary>
    Public Function FindFeatureLayer(ByRef sLayerName As String, ByRef pMap As IMap) As IFeatureLayer

        Dim lCtr As Short
        Dim pLayer As ILayer
        Dim pFCLayer As IFeatureLayer
        Dim pCompLayer As ICompositeLayer

        For lCtr = 0 To pMap.LayerCount - 1
            pLayer = pMap.Layer(lCtr)
            ' Feature layers are tested before composite layers, so a layer is only descended into
            ' when it is not itself a feature layer.
            If TypeOf pLayer Is IFeatureLayer Then
                pFCLayer = pMap.Layer(lCtr)
                If UCase(pFCLayer.Name) = UCase(sLayerName) Then Return pFCLayer
            ElseIf TypeOf pLayer Is ICompositeLayer Then
                pCompLayer = pMap.Layer(lCtr)
                pFCLayer = FindFeatureLayerInComposite(pCompLayer, sLayerName)
                If Not pFCLayer Is Nothing Then Return pFCLayer
            End If
        Next lCtr
        Return Nothing
    End Function
    ''' <summary>
    ''' Recursive search of a group layer; the result is never assigned when the loop finds no
    ''' match, so it falls back to Nothing, which lets the caller keep scanning.
    ''' </summary>
    Private Function FindFeatureLayerInComposite(ByRef pCompLayer As ICompositeLayer, ByRef sLayerName As String) As IFeatureLayer
        Dim lCtr As Integer
        Dim pFCLayer As IFeatureLayer
        Dim pNestedCompLayer As ICompositeLayer

        For lCtr = 0 To pCompLayer.Count - 1
            If TypeOf pCompLayer.Layer(lCtr) Is IFeatureLayer Then
                pFCLayer = pCompLayer.Layer(lCtr)
                If UCase(pFCLayer.Name) = UCase(sLayerName) Then
                    FindFeatureLayerInComposite = pFCLayer
                    Exit For
                End If
            ElseIf TypeOf pCompLayer.Layer(lCtr) Is ICompositeLayer Then
                pNestedCompLayer = pCompLayer.Layer(lCtr)
                ' Depth-first: the whole nested group is searched before the next sibling, and the
                ' first hit ends every enclosing loop.
                pFCLayer = FindFeatureLayerInComposite(pNestedCompLayer, sLayerName)
                If Not pFCLayer Is Nothing Then
                    FindFeatureLayerInComposite = pFCLayer
                    Exit For
                End If
            End If
        Next lCtr
    End Function

    'Purpose: Sets a unique ID to the specified layer and adds the ID to the layer's extensionproperties
    '
    Public Sub SetUniqueLayerID(ByRef pLayer As ILayer)
        Dim pLayerExt As ILayerExtensions
        Dim pPropertySet As IPropertySet
        Dim lCtr As Object
        Dim pUnk As stdole.IUnknown
        Dim pPS As IPropertySet
        Dim pUID As IUID
        Dim vID As String
        Dim UniqueFound As Boolean

        UniqueFound = False
        ' Errors are suppressed, so a layer without extension support, or a property set that
        ' lacks the key, just leaves values unset instead of raising.
        On Error Resume Next
        pUID = New UID
        ' The cast yields Nothing when the layer does not implement ILayerExtensions, and the sub
        ' then does nothing.
        pLayerExt = pLayer
        If Not pLayerExt Is Nothing Then
            'Search through the layer's extensions to see if our UniqueID property already exists
            For lCtr = 0 To pLayerExt.ExtensionCount - 1
                pUnk = pLayerExt.Extension(lCtr)
                If TypeOf pUnk Is IPropertySet Then
                    pPS = pUnk
                    On Error Resume Next
                    ' If this read fails, vID keeps its earlier value, which is always empty here
                    ' because a non-empty value would already have ended the loop.
                    vID = pPS.GetProperty("SelriNexUniqueID")
                    If Len(vID) > 0 Then
                        UniqueFound = True
                        Exit For
                    End If
                End If
            Next lCtr
            'No ID was found, create a new propertyset
            'and add it to the layer's extensions.
            If UniqueFound = False Then
                ' Generate gives the UID a new GUID string, which is stored under the same key
                ' that GetUniqueLayerID reads.
                pUID.Generate()
                pPropertySet = New PropertySet
                pPropertySet.SetProperty("SelriNexUniqueID", pUID.Value)
                pUnk = pPropertySet
                pLayerExt.AddExtension(pUnk)
            End If
        End If

    End Sub

    'Purpose: Returns the value of the layer's Unique ID property
    Public Function GetUniqueLayerID(ByRef pLayer As ILayer) As String
        Dim pLayerExt As ILayerExtensions
        Dim pPropertySet As IPropertySet
        Dim lCtr As Object
        Dim pUnk As stdole.IUnknown
        Dim pPS As IPropertySet
        Dim vID As String
        Dim UniqueFound As Boolean

        ' Returns "" when the layer has no extensions, no property set holds a non-empty ID, or an
        ' error occurs during the search.
        GetUniqueLayerID = ""
        UniqueFound = False
        On Error Resume Next
        pLayerExt = pLayer
        If Not pLayerExt Is Nothing Then
            'Search through the layer's extensions to see if our UniqueID property already exists
            For lCtr = 0 To pLayerExt.ExtensionCount - 1
                pUnk = pLayerExt.Extension(lCtr)
                If TypeOf pUnk Is IPropertySet Then
                    pPS = pUnk
                    On Error Resume Next
                    vID = pPS.GetProperty("SelriNexUniqueID")
                    If Len(vID) > 0 Then
                        UniqueFound = True
                        Exit For
                    End If
                End If
            Next lCtr
        End If

        If UniqueFound = True Then
            GetUniqueLayerID = vID
        End If
    End Function

    ''' <summary>
    ''' AsKey chooses between matching property names and property values; the late-bound "="
    ''' follows Option Compare Text, so string matches ignore case, and an empty set returns False.
    ''' </summary>
    Public Function ExistsInProperties(ByRef pPropertySet As IPropertySet, ByRef pItem As Object, ByRef AsKey As Boolean) As Boolean
        Dim i As Object
        Dim Names As Object
        Dim Values As Object
        Dim ExistsAlready As Boolean

        ExistsAlready = False
        ' Fills two parallel arrays, so Names(i) and Values(i) describe the same property.
        pPropertySet.GetAllProperties(Names, Values)
        For i = 0 To pPropertySet.Count - 1
            If AsKey = True Then
                If Names(i) = pItem Then
                    ExistsAlready = True
                    Exit For
                End If
            Else
                If Values(i) = pItem Then
                    ExistsAlready = True
                    Exit For
                End If
            End If
        Next i
        ExistsInProperties = ExistsAlready
    End Function

    'Purpose: Create and return a polygon feature from an envelope
    Public Function Env2Polygon(ByVal pEnv As IEnvelope) As IPolygon
        Dim pPoly As ISegmentCollection

        pPoly = New ESRI.ArcGIS.Geometry.Polygon()
        ' SetRectangle replaces the segments with the envelope's four corners as a closed ring;
        ' for example, envelope (0,0)-(2,1) yields a 2 by 1 rectangle.
        pPoly.SetRectangle(pEnv)
        Env2Polygon = pPoly
    End Function
    'Purpose: Find the map frame in which the specified layer resides
    Public Function FindMapFrame(ByRef pMXDoc As IMxDocument, ByRef pLayer As ILayer) As IMapFrame
        Dim pFoundMapFrame As IMapFrame
        Dim pElement As IElement
        Dim pElementProp As IElementProperties
        Dim pMapElement As IElement
        Dim pEnumElem As IEnumElement
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pGroupElement As IGroupElement
        Dim pMap As IMap
        Dim pMapFrame As IMapFrame
        Dim pEnumLayer As IEnumLayer
        Dim pTmpTextElement As ITextElement
        Dim pGroup As IGroupElement
        Dim pTmpLayer As ILayer
        Dim pTmpElement As IElement
        Dim ElemCtr As Object
        Dim pUID As IUID
        Dim ElementCount As Object
        Dim LayerName As String

        ' Restricts the layer enumerations below to layers matching this identifier, with
        ' recursion so layers nested in group layers are included.
        pUID = New ESRI.ArcGIS.esriSystem.UID
        pUID.Value = "{34C20002-4D3C-11D0-92D8-00805F7C28B0}"

        ' Walks the page layout's top-level elements, checking map frames directly and looking one
        ' level into element enumerations and group elements; groups nested deeper are not
        ' searched.
        pGraphicsContainer = pMXDoc.PageLayout
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next()
        Do While Not pElement Is Nothing
            If TypeOf pElement Is IMapFrame Then
                pMapFrame = pElement
                pMap = pMapFrame.Map
                pEnumLayer = pMap.Layers(pUID, True)
                pEnumLayer.Reset()
                pTmpLayer = pEnumLayer.Next
                Do While Not pTmpLayer Is Nothing
                    ' Matches by object identity, not by name, so only the exact layer instance
                    ' passed in is found.
                    If pTmpLayer Is pLayer Then
                        pFoundMapFrame = pMapFrame
                        GoTo FoundFrame
                    End If
                    pTmpLayer = pEnumLayer.Next
                Loop
            ElseIf TypeOf pElement Is IEnumElement Then
                pEnumElem = pElement
                pEnumElem.Reset()
                pMapElement = pEnumElem.Next()
                Do While Not pMapElement Is Nothing
                    If TypeOf pMapElement Is IMapFrame Then
                        pMapFrame = pMapElement
                        pMap = pMapFrame.Map
                        pEnumLayer = pMap.Layers(pUID, True)
                        pEnumLayer.Reset()
                        pTmpLayer = pEnumLayer.Next
                        Do While Not pTmpLayer Is Nothing
                            If pTmpLayer Is pLayer Then
                                pFoundMapFrame = pMapFrame
                                GoTo FoundFrame
                            End If
                            pTmpLayer = pEnumLayer.Next
                        Loop
                    End If
                    pMapElement = pEnumElem.Next()
                Loop
            ElseIf TypeOf pElement Is IGroupElement Then
                pGroupElement = pElement
                For ElemCtr = 0 To pGroupElement.ElementCount - 1
                    pMapElement = pGroupElement.Element(ElemCtr)
                    If TypeOf pMapElement Is IMapFrame Then
                        pMapFrame = pMapElement
                        pMap = pMapFrame.Map
                        pEnumLayer = pMap.Layers(pUID, True)
                        pEnumLayer.Reset()
                        pTmpLayer = pEnumLayer.Next
                        Do While Not pTmpLayer Is Nothing
                            If pTmpLayer Is pLayer Then
                                pFoundMapFrame = pMapFrame
                                GoTo FoundFrame
                            End If
                            pTmpLayer = pEnumLayer.Next
                        Loop
                    End If
                Next ElemCtr
            End If
            pElement = pGraphicsContainer.Next()
        Loop
' Reached by GoTo from any nested loop, or after the walk ends with pFoundMapFrame still Nothing,
' which is then returned.
FoundFrame:
        FindMapFrame = pFoundMapFrame
    End Function
    'Purpose: Transform the specified rectangle from page space to mapspace
    Public Sub TransformRectFromPageToMapUnits(ByRef pEnv As IEnvelope, ByRef pMXDoc As IMxDocument, ByRef pMapFrame As IMapFrame)
        Dim pPgDisp As IDisplayTransformation
        Dim pMapDisp As IDisplayTransformation
        Dim pMap As IMap
        Dim rect As tagRECT
        Dim pPageView As IActiveView
        Dim pMapView As IActiveView

        pMap = pMapFrame.Map
        pPageView = pMXDoc.PageLayout
        pMapView = pMap
        pPgDisp = pPageView.ScreenDisplay.DisplayTransformation
        pMapDisp = pMapView.ScreenDisplay.DisplayTransformation
        ' Order matters: the page layout's transformation runs first and the map's second, both
        ' sharing rect and the caller's envelope, which is updated in place because pEnv is ByRef.
        pPgDisp.TransformRect(pEnv, rect, 9)
        pMapDisp.TransformRect(pEnv, rect, 5)
    End Sub

    ''' <summary>
    ''' Moves the polygon's centroid to a target point, scales it about that point by map scale
    ''' times the page-to-map unit factor, then rotates it against the display rotation; the polygon
    ''' itself is altered and also returned.
    ''' </summary>
    Public Function TransformRotatedPageUnitsToMapUnits(ByRef pPolygon As IPolygon, ByRef pPageLayout As IPageLayout, ByRef pMapFrame As IMapFrame, Optional ByRef IsIndexGrid As Boolean = False, Optional ByRef Row As Object = Nothing, Optional ByRef Col As Object = Nothing, Optional ByRef RowCount As Short = 0, Optional ByRef ColCount As Short = 0) As IPolygon
        Dim dSizeRatio As Double
        Dim dAngleToRotate As Double
        Dim pTransform2D As ITransform2D
        Dim pArea As IArea
        Dim pCentroid As IPoint
        Dim pMap As IMap
        Dim pActiveView As IActiveView
        Dim MapExtent As IEnvelope
        Dim pStartPoint As IPoint
        Dim pEndPoint As IPoint

        'Start transforming
        pTransform2D = pPolygon
        pArea = pTransform2D
        pCentroid = pArea.Centroid

        pMap = pMapFrame.Map
        pActiveView = pMap
        MapExtent = pActiveView.Extent
        pStartPoint = New ESRI.ArcGIS.Geometry.Point()
        pEndPoint = New ESRI.ArcGIS.Geometry.Point()

        'For Entering grid index
        'compute next line here
        If IsIndexGrid = True Then
            pStartPoint.X = (MapExtent.LowerLeft.X + MapExtent.UpperRight.X) / 2
            pStartPoint.Y = (MapExtent.LowerLeft.Y + MapExtent.UpperRight.Y) / 2
            pEndPoint.X = MapExtent.LowerLeft.X + (MapExtent.UpperRight.X - MapExtent.LowerLeft.X) * ((Col + 0.5) / ColCount)
            pEndPoint.Y = MapExtent.LowerLeft.Y + (MapExtent.UpperRight.Y - MapExtent.LowerLeft.Y) * (((RowCount - Row) - 0.5) / RowCount)
        Else
            ' Without a grid, both the target and the rotation pivot are the centre of the map's
            ' visible extent.
            pEndPoint.X = (MapExtent.LowerLeft.X + MapExtent.UpperRight.X) / 2
            pEndPoint.Y = (MapExtent.LowerLeft.Y + MapExtent.UpperRight.Y) / 2
            pStartPoint.X = (MapExtent.LowerLeft.X + MapExtent.UpperRight.X) / 2
            pStartPoint.Y = (MapExtent.LowerLeft.Y + MapExtent.UpperRight.Y) / 2
        End If

        'compute angle here
        Dim pDispTrans As IDisplayTransformation
        Dim pTmpRot As Double
        pDispTrans = pActiveView.ScreenDisplay.DisplayTransformation
        pTmpRot = pDispTrans.Rotation
        ' The display rotation is read in degrees and turned into radians for Rotate below.
        dAngleToRotate = Deg2Rad(pTmpRot)
        pDispTrans.Rotation = pTmpRot

        'compute sizeratio here
        dSizeRatio = PageUnitsToMapUnits(pPageLayout, pMap)

        With pTransform2D
            ' The first move puts the centroid at the origin and the second places it on the
            ' target, so the shape lands centred there regardless of where it started.
            .Move(-pCentroid.X, -pCentroid.Y)
            .Move(pEndPoint.X, pEndPoint.Y)
            ' For example, at map scale 10000 with inch page units and metre map units, the factor
            ' is 10000 * 0.0254 = 254, so one page inch becomes 254 map metres.
            .Scale(pEndPoint, pMapFrame.Map.MapScale * dSizeRatio, pMapFrame.Map.MapScale * dSizeRatio)
            .Rotate(pStartPoint, -dAngleToRotate)
        End With

        TransformRotatedPageUnitsToMapUnits = pTransform2D

    End Function
    'Purpose: Convert 1 page unit into map units
    Public Function PageUnitsToMapUnits(ByRef pPageLayout As IPageLayout, ByRef pMap As IMap) As Double
        Dim pPageView As IActiveView
        Dim pMapView As IActiveView
        Dim pUnitConv As IUnitConverter

        pPageView = pPageLayout
        pMapView = pMap
        pUnitConv = New UnitConverter
        ' Converts exactly one unit, so the result is a multiplier for page lengths; the units
        ' come from each view's display transformation.
        PageUnitsToMapUnits = pUnitConv.ConvertUnits(1, pPageView.ScreenDisplay.DisplayTransformation.Units, pMapView.ScreenDisplay.DisplayTransformation.Units)
    End Function
    'Purpose:   Convert degrees to radians
    Public Function Deg2Rad(ByRef dDeg As Double) As Double
        Dim pi As Double
        ' Atan(1) is a quarter of pi, so this yields pi; for example, 90 degrees gives about
        ' 1.5708.
        pi = System.Math.Atan(1) * 4
        Deg2Rad = (dDeg / 180) * pi
    End Function

End Module
