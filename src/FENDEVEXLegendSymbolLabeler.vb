Option Compare Text
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports esriFieldType = ESRI.ArcGIS.Geodatabase.esriFieldType
Imports ESRI.ArcGIS.Framework
Imports Microsoft.VisualBasic.Compatibility
''' <summary>
''' One instance carries state from call to call: the parsed parts, the label collections, the
''' delimiters and join flag set by VerifyExpression, and the options loaded from the layer. Calls
''' on one layer therefore run in the order VerifyExpression or MakeLabels, then SetLabels, then
''' optionally ResetLabels. The ProgId attribute registers the class for COM under the name shown.
''' </summary>
<System.Runtime.InteropServices.ProgId("FENDEVEXLegendSymbolLabeler")> Public Class FENDEVEXLegendSymbolLabeler
    ''' <summary>
    ''' Last status or error text. Failing paths store the reason here before returning False, and
    ''' the Message property hands it to the caller; EvaluateExpression also leaves a success text
    ''' in it.
    ''' </summary>
    Dim pMsg As String
    ''' <summary>
    ''' Parsed expression in reading order, filled by EvaluateExpression. Each part is a Collection
    ''' whose first item is its kind: ("Text", literal), ("LEGEND", "LABEL" or "VALUE") or ("Field",
    ''' field name, modifier list), where each modifier entry is (name, parameter 1, parameter 2).
    ''' VerifyExpression requires the first entry of a field's list to name a statistic.
    ''' </summary>
    Dim pPartsList As Collection
    ''' <summary>
    ''' Labels built by the Make routines, one per renderer class in class-index order, so SetLabels
    ''' reads entry i+1 for class i. A class with no matching rows gets its class value instead of a
    ''' built label.
    ''' </summary>
    Dim pLabels As Collection
    ''' <summary>
    ''' Renderer labels captured by SetLabels before it first writes. It is only filled while empty,
    ''' so it keeps the labels from the first SetLabels call on this instance, and ResetLabels
    ''' writes them back by the same 1-based positions.
    ''' </summary>
    Dim pOriginalLabels As Collection
    ''' <summary>
    ''' Outcome of the last operation; Labels and OriginalLabels return empty collections while it
    ''' is False.
    ''' </summary>
    Dim pStatus As Boolean
    ''' <summary>
    ''' Set by the unique value and class breaks routines when at least one class matched no rows;
    ''' MakeLabels clears it at the start of each call.
    ''' </summary>
    Dim pSkipped As Boolean
    ''' <summary>
    ''' Label text from a sample run of MakeSimpleRendererLabel, shown by VerifyExpression in its
    ''' message box.
    ''' </summary>
    Dim pSampleLabel
    Dim pApplyDefinitionQuery As Boolean
    Dim pApplySelectionSet As Boolean
    ''' <summary>
    ''' Saved ConsiderExtent flag read from the layer; the label routines decide on spatial
    ''' filtering by m_pSpatialQueryGeometry instead.
    ''' </summary>
    Dim m_bConsiderExtent As Boolean
    ''' <summary>
    ''' Saved extent option read from the layer. Values 1 and 3 select the contains relation for
    ''' spatial queries and any other value selects intersects; CheckUseMapSeriesGeometryStatus
    ''' treats values above 1 as the map-series case.
    ''' </summary>
    Dim m_lExtentOption As Long

    ''' <summary>
    ''' Loaded as the inverse of the saved DoNotAutoRefresh flag; IsAutoRefreshedLegend computes its
    ''' answer separately from the layer.
    ''' </summary>
    Dim m_bAutoRefreshLegend As Boolean
    ''' <summary>
    ''' When True, failures and the sample label are also reported in message boxes; otherwise
    ''' callers read Message.
    ''' </summary>
    Private pPopupResults As Boolean
    ''' <summary>
    ''' When True, SetLabels also overwrites the renderer's default label for the all-other-values
    ''' class; saved layer options can replace this value.
    ''' </summary>
    Private pUpdateAllOtherValues As Boolean
#Region "Exposed Properties"
    Public Property ShowMessages() As Boolean
        Get
            ShowMessages = pPopupResults
        End Get
        Set(ByVal pShowMessages As Boolean)
            pPopupResults = pShowMessages
        End Set
    End Property

    Public Property ApplyDefinitionQuery() As Boolean
        Get
            ApplyDefinitionQuery = pApplyDefinitionQuery
        End Get
        Set(ByVal pApply As Boolean)
            pApplyDefinitionQuery = pApply
        End Set
    End Property

    Public Property ApplySelectionSet() As Boolean
        Get
            ApplySelectionSet = pApplySelectionSet
        End Get
        Set(ByVal pApply As Boolean)
            pApplySelectionSet = pApply
        End Set
    End Property

    Public Property UpdateAllOtherValues() As Boolean
        Get
            UpdateAllOtherValues = pUpdateAllOtherValues
        End Get
        Set(ByVal pUpdateAll As Boolean)
            pUpdateAllOtherValues = pUpdateAll
        End Set
    End Property
    ''' <summary>
    ''' Maximum characters per line for built labels; zero or less leaves labels unwrapped.
    ''' MakeLabels may replace the value set here with the wrap length saved on the layer.
    ''' </summary>
    Public Property WrapTextIfLongerThan() As Short
        Get
            WrapTextIfLongerThan = m_pWrapIfLongerThan
        End Get
        Set(ByVal pWrapIfLongerThan As Short)
            m_pWrapIfLongerThan = pWrapIfLongerThan
        End Set
    End Property

    ''' <summary>
    ''' True when the layer's display table is a relationship query table, that is, the layer
    ''' carries a join. It picks the table queried for statistics and the delimiter pair used when
    ''' the code writes its own where clauses.
    ''' </summary>
    Private m_bIsJoinedTable As Boolean
    ''' <summary>
    ''' Set when a field named in the expression has a table prefix other than the layer's dataset
    ''' name.
    ''' </summary>
    Private m_bHasJoinedFields As Boolean

    ''' <summary>
    ''' Dataset name and category from the layer's data source; the category decides the field
    ''' delimiters and the name is compared with a joined field's table prefix.
    ''' </summary>
    Private m_sDSName As String
    Private m_sDSCategory As String
    ''' <summary>
    ''' Characters wrapped around a field name in where clauses built here: square brackets for
    ''' personal geodatabases, double quotes for shapefiles, nothing otherwise. The joined pair is
    ''' used instead when the layer has a join.
    ''' </summary>
    Private m_sFieldDelimiterLeft As String
    Private m_sFieldDelimiterRight As String
    Private m_sJoinedFieldDelimiterLeft As String
    Private m_sJoinedFieldDelimiterRight As String
    Private m_pWrapIfLongerThan As Short
    ''' <summary>
    ''' Optional search geometry for the current MakeLabels call; when set, each class query becomes
    ''' a spatial query instead of an attribute-only search.
    ''' </summary>
    Private m_pSpatialQueryGeometry As IGeometry
#End Region

#Region "Exposed Functions"
    ''' <summary>
    ''' Returns the stored collection object itself, not a copy, when the last operation succeeded,
    ''' and a new empty collection otherwise, so callers must check the Boolean result before
    ''' trusting the count.
    ''' </summary>
    Public ReadOnly Property Labels() As Collection
        Get
            Dim pList As New Collection
            If pStatus = True Then pList = pLabels
            Labels = pList
        End Get
    End Property

    Public ReadOnly Property OriginalLabels() As Collection
        Get
            Dim pList As New Collection
            If pStatus = True Then pList = pOriginalLabels
            OriginalLabels = pList
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Message = pMsg
        End Get
    End Property

    ''' <summary>
    ''' True when the last MakeLabels left one or more classes with their plain class value because
    ''' no rows matched.
    ''' </summary>
    Public ReadOnly Property SkippedLegendItems() As Boolean
        Get
            SkippedLegendItems = pSkipped
        End Get
    End Property

    Public Function IsAutoRefreshedLegend(ByRef pLayer As ILayer) As Boolean
        IsAutoRefreshedLegend = CheckAutoRefreshStatus(pLayer)
    End Function

    ''' <summary>
    ''' True when any property-set extension on the layer stores an extent option above 1.
    ''' </summary>
    Public Function IsUsingMapSeriesPolygonExtent(ByRef pLayer As ILayer) As Boolean
        IsUsingMapSeriesPolygonExtent = CheckUseMapSeriesGeometryStatus(pLayer)
    End Function

    ''' <summary>
    ''' Returns the expression saved on the layer, or an empty string when none is stored.
    ''' </summary>
    Public Function LabelExpression(ByRef pLayer As ILayer) As String
        LabelExpression = GetLayerLabelExpression(pLayer)
    End Function

    ''' <summary>
    ''' Removes the first layer extension whose saved expression is not empty, which drops every
    ''' setting stored beside it in that property set.
    ''' </summary>
    Public Sub RemoveLegendSymbolLabelProperties(ByRef pLayer As ILayer)
        DeleteLegendSymbolProperties(pLayer)
    End Sub

    ''' <summary>
    ''' Writes back the labels captured in pOriginalLabels, matching class i to entry i+1. It needs
    ''' a prior SetLabels on this instance; with an empty collection the first index raises and the
    ''' Failure block returns False.
    ''' </summary>
    Public Function ResetLabels(ByRef pLayer As ILayer) As Boolean
        On Error GoTo Failure
        Dim i
        Dim pgLayer As IGeoFeatureLayer = pLayer
        Dim pRend As IFeatureRenderer = pgLayer.Renderer
        If TypeOf pRend Is ISimpleRenderer Then
            Dim pSRend As ISimpleRenderer = pRend
            ' A simple renderer has one label, stored first in pOriginalLabels.
            pSRend.Label = pOriginalLabels(1)
        ElseIf TypeOf pRend Is IUniqueValueRenderer Then
            Dim pUVRend As IUniqueValueRenderer = pRend
            Dim pRC As IRendererClasses = pRend
            Dim ClassValue
            For i = 0 To pRC.ClassCount - 1
                ' With the default symbol on, the renderer reports one class more than it has
                ' values; the last class is the all-other-values class and takes its text through
                ' DefaultLabel, not through Label(value).
                If pUVRend.UseDefaultSymbol = True Then
                    If i < pRC.ClassCount - 1 Then
                        ClassValue = pUVRend.Value(CInt(i))
                        pUVRend.Label(ClassValue) = pOriginalLabels(i + 1)
                    Else
                        pUVRend.DefaultLabel = pOriginalLabels(i + 1)
                    End If
                Else
                    ClassValue = pUVRend.Value(CInt(i))
                    pUVRend.Label(ClassValue) = pOriginalLabels(i + 1)
                End If
            Next
        ElseIf TypeOf pRend Is IClassBreaksRenderer Then
            Dim pCBRend As IClassBreaksRenderer = pRend
            For i = 0 To pCBRend.BreakCount - 1
                pCBRend.Label(i) = pOriginalLabels(i + 1)
            Next
        ElseIf TypeOf pRend Is IBivariateRenderer Then
            Dim pMARend As IBivariateRenderer = pRend
            ' A bivariate renderer is handled through its main renderer, which must be unique
            ' value or class breaks for anything to change.
            Dim pRend2 As IFeatureRenderer = pMARend.MainRenderer
            If TypeOf pRend2 Is IUniqueValueRenderer Then
                Dim pUVRend As IUniqueValueRenderer = pRend2
                Dim pRC As IRendererClasses = pRend2
                Dim ClassValue
                For i = 0 To pRC.ClassCount - 1
                    If pUVRend.UseDefaultSymbol = True Then
                        If i < pRC.ClassCount - 1 Then
                            ClassValue = pUVRend.Value(CInt(i))
                            pUVRend.Label(ClassValue) = pOriginalLabels(i + 1)
                        Else
                            pUVRend.DefaultLabel = pOriginalLabels(i + 1)
                        End If
                    Else
                        ClassValue = pUVRend.Value(CInt(i))
                        pUVRend.Label(ClassValue) = pOriginalLabels(i + 1)
                    End If
                Next
            ElseIf TypeOf pRend2 Is IClassBreaksRenderer Then
                Dim pCBRend As IClassBreaksRenderer = pRend2
                For i = 0 To pCBRend.BreakCount - 1
                    pCBRend.Label(i) = pOriginalLabels(i + 1)
                Next
            End If
            ' Rebuilds the bivariate legend so the restored labels of the main renderer show in
            ' it.
            pMARend.CreateLegend()
        End If
        ' Success returns True directly and leaves pStatus as it was.
        Return True
Failure:
        pMsg = Err.Description
        ' Falls back to a fixed text when the error carries no description.
        If pMsg = "" Then pMsg = "Unknown Error in ResetLabels!"
        If pPopupResults Then MsgBox(pMsg, MsgBoxStyle.Critical, "Invalid Expression!")
        pStatus = False
        ResetLabels = pStatus
    End Function
    ''' <summary>
    ''' Copies pLabels into the renderer's class labels, keeping the current labels first when
    ''' pOriginalLabels is still empty. pLabels must come from a MakeLabels run on the same
    ''' renderer, since entry i+1 is applied to class i and a shorter collection makes indexing
    ''' raise and the call fail. Entries equal to $$SKIPPED leave their class untouched.
    ''' </summary>
    Public Function SetLabels(ByRef pLayer As ILayer) As Boolean
        'this function sets renderer labels
        On Error GoTo Failure

        Dim i
        Dim pgLayer As IGeoFeatureLayer = pLayer
        Dim pRend As IFeatureRenderer = pgLayer.Renderer
        If TypeOf pRend Is ISimpleRenderer Then
            Dim pSRend As ISimpleRenderer = pRend
            ' Captured only once per instance, so repeated SetLabels calls keep the very first
            ' labels for ResetLabels.
            If pOriginalLabels.Count <= 0 Then pOriginalLabels.Add(pSRend.Label)
            pSRend.Label = pLabels(1)
        ElseIf TypeOf pRend Is IUniqueValueRenderer Then
            Dim pUVRend As IUniqueValueRenderer = pRend
            Dim pRC As IRendererClasses = pRend
            Dim ClassValue
            Dim pValue
            If pOriginalLabels.Count <= 0 Then
                For i = 0 To pRC.ClassCount - 1
                    ' IRendererClasses.Class returns the class's label text, which is what
                    ' ResetLabels writes back.
                    pOriginalLabels.Add(pRC.Class(CInt(i)))
                Next
            End If
            For i = 0 To pRC.ClassCount - 1
                If pUVRend.UseDefaultSymbol = True Then
                    If i < pRC.ClassCount - 1 Then
                        ClassValue = pUVRend.Value(CInt(i))
                        pValue = (pLabels(i + 1))
                        ' Under Option Compare Text this comparison ignores case, so $$skipped
                        ' also keeps the current label.
                        If Not pValue = "$$SKIPPED" Then pUVRend.Label(ClassValue) = pLabels(i + 1)
                    Else
                        ' The all-other-values label is written only when UpdateAllOtherValues is
                        ' True, so with it False the default class keeps its text even if pLabels
                        ' holds a value for it.
                        If pUpdateAllOtherValues Then
                            pValue = (pLabels(i + 1))
                            If Not pValue = "$$SKIPPED" Then pUVRend.DefaultLabel = pLabels(i + 1)
                        End If
                    End If
                Else
                    ClassValue = pUVRend.Value(CInt(i))
                    pValue = (pLabels(i + 1))
                    If Not pValue = "$$SKIPPED" Then pUVRend.Label(ClassValue) = pLabels(i + 1)
                End If
            Next
        ElseIf TypeOf pRend Is IClassBreaksRenderer Then
            Dim pCBRend As IClassBreaksRenderer = pRend
            If pOriginalLabels.Count <= 0 Then
                For i = 0 To pCBRend.BreakCount - 1
                    pOriginalLabels.Add(pCBRend.Label(CInt(i)))
                Next
            End If
            Dim pValue
            For i = 0 To pCBRend.BreakCount - 1
                pValue = (pLabels(i + 1))
                If Not pValue = "$$SKIPPED" Then pCBRend.Label(CInt(i)) = pLabels(i + 1)
            Next
        ElseIf TypeOf pRend Is IBivariateRenderer Then
            Dim pBMRend As IBivariateRenderer = pRend
            Dim pRend2 As IFeatureRenderer = pBMRend.MainRenderer
            If TypeOf pRend2 Is IUniqueValueRenderer Then
                Dim pUVRend As IUniqueValueRenderer = pRend2
                Dim pRC As IRendererClasses = pRend2
                Dim ClassValue
                Dim pValue
                If pOriginalLabels.Count <= 0 Then
                    For i = 0 To pRC.ClassCount - 1
                        pOriginalLabels.Add(pRC.Class(CInt(i)))
                    Next
                End If
                For i = 0 To pRC.ClassCount - 1
                    If pUVRend.UseDefaultSymbol = True Then
                        If i < pRC.ClassCount - 1 Then
                            ClassValue = pUVRend.Value(CInt(i))
                            pValue = (pLabels(i + 1))
                            If Not pValue = "$$SKIPPED" Then pUVRend.Label(ClassValue) = pLabels(i + 1)
                        Else
                            If pUpdateAllOtherValues Then
                                pValue = (pLabels(i + 1))
                                If Not pValue = "$$SKIPPED" Then pUVRend.DefaultLabel = pLabels(i + 1)
                            End If
                        End If
                    Else
                        ClassValue = pUVRend.Value(CInt(i))
                        pValue = (pLabels(i + 1))
                        If Not pValue = "$$SKIPPED" Then pUVRend.Label(ClassValue) = pLabels(i + 1)
                    End If
                Next
            ElseIf TypeOf pRend2 Is IClassBreaksRenderer Then
                Dim pCBRend As IClassBreaksRenderer = pRend2
                If pOriginalLabels.Count <= 0 Then
                    For i = 0 To pCBRend.BreakCount - 1
                        pOriginalLabels.Add(pCBRend.Label(CInt(i)))
                    Next
                End If
                Dim pValue
                For i = 0 To pCBRend.BreakCount - 1
                    pValue = (pLabels(i + 1))
                    If Not pValue = "$$SKIPPED" Then pCBRend.Label(CInt(i)) = pLabels(i + 1)
                Next
            End If
            ' CreateLegend rebuilds the combined legend so the new main-renderer labels appear.
            pBMRend.CreateLegend()
        End If
        Return True
Failure:
        pMsg = Err.Description & " " & Erl()
        If pMsg = "" Then pMsg = "Unknown Error in SetLabels!"
        If pPopupResults Then MsgBox(pMsg, MsgBoxStyle.Critical, "Invalid Expression!")
        pStatus = False
        SetLabels = pStatus
    End Function

    ''' <summary>
    ''' Builds pLabels for the layer: verifies and parses the expression, resets per-call state,
    ''' loads saved layer options, then hands off to the routine for the renderer type. The optional
    ''' geometry limits each class query spatially. Returns True on success; on failure pMsg holds
    ''' the reason and, with ShowMessages on, a message box shows it.
    ''' </summary>
    Public Function MakeLabels(ByRef pLayer As ILayer, ByRef pExpression As String, Optional ByVal SpatialQueryGeometry As IGeometry = Nothing) As Boolean
        On Error GoTo Failure
        ' A failed check exits with the function's default value False; VerifyExpression has
        ' already set pMsg and pStatus.
        If VerifyExpression(pLayer, pExpression) = False Then Exit Function
        ' Cleared on every call so a geometry or skipped flag from an earlier call is not reused.
        m_pSpatialQueryGeometry = Nothing
        pSkipped = False
        If Not SpatialQueryGeometry Is Nothing Then m_pSpatialQueryGeometry = SpatialQueryGeometry
        Dim pgLayer As IGeoFeatureLayer = pLayer

        Dim pRend As IFeatureRenderer = pgLayer.Renderer

        ' Saved layer options override ApplySelectionSet, the extent option, the wrap width and
        ' UpdateAllOtherValues set by the caller.
        GetLayerSavedToolOptions(pLayer)

        ' VerifyExpression only accepts these four renderer types, so one branch runs; each
        ' routine sets pStatus and fills pLabels.
        If TypeOf pRend Is ISimpleRenderer Then
            pStatus = MakeSimpleRendererLabel(pLayer)
            If pStatus = False Then GoTo Failure
        ElseIf TypeOf pRend Is IUniqueValueRenderer Then
            pStatus = MakeUniqueRendererLabels(pLayer)
            If pStatus = False Then GoTo Failure
        ElseIf TypeOf pRend Is IClassBreaksRenderer Then
            pStatus = MakeClassBreaksRendererLabels(pLayer)
            If pStatus = False Then GoTo Failure
        ElseIf TypeOf pRend Is IBivariateRenderer Then
            pStatus = MakeBivariateRendererLabels(pLayer)
            If pStatus = False Then GoTo Failure
        End If

        Return pStatus
Failure:
        pMsg = Err.Description
        If pMsg = "" Then pMsg = "Unknown Error in MakeLabels!"
        If pPopupResults Then MsgBox(pMsg, MsgBoxStyle.Critical, "Invalid Expression!")
        pStatus = False
        MakeLabels = pStatus
    End Function

    ''' <summary>
    ''' Checks that the layer is a geo-feature layer with a supported renderer, ungrouped unique
    ''' values, existing fields of suitable types and a summary method per field, parsing the
    ''' expression into pPartsList on the way. It also sets the join flag and field delimiters that
    ''' the label routines rely on, so it must run before them. With pMakeSampleLabel it builds one
    ''' label and, if ShowMessages is on, shows it and optionally a readable breakdown of the parts.
    ''' </summary>
    Public Function VerifyExpression(ByRef pLayer As ILayer, ByRef pExpression As String, Optional ByRef pMakeSampleLabel As Boolean = False, Optional ByRef pShowLabelingInstructions As Boolean = False) As Boolean
        Dim pUV As IUniqueValueRenderer
        On Error GoTo Failure2
        Dim pISupportsRenderers_GeoFL As Boolean = False
        If TypeOf pLayer Is IGeoFeatureLayer Then pISupportsRenderers_GeoFL = True
        If pISupportsRenderers_GeoFL = False Then
            pMsg = "Layer must be a type of Geo-Feature Layer!"
            GoTo Failure
        End If
        Dim pgLayer As IGeoFeatureLayer = pLayer
        Dim pRend As IFeatureRenderer = pgLayer.Renderer
        Dim pCompat As Boolean = False
        If TypeOf pRend Is ISimpleRenderer Then pCompat = True
        If TypeOf pRend Is IUniqueValueRenderer Then pCompat = True
        If TypeOf pRend Is IClassBreaksRenderer Then pCompat = True
        If TypeOf pRend Is IBivariateRenderer Then pCompat = True
        If pCompat = False Then
            pMsg = "Layer's legend must be a Simple, Unique Value, Graduated Color/Symbol, or Multi-Attribute type!"
            GoTo Failure

        End If
        ' Grouping check: with the default symbol on, the class count includes the
        ' all-other-values class, so it must be one more than the value count. For example, six
        ' values with a default symbol give seven classes; if two values share one class, six
        ' values meet six classes and 6 - 1 <> 6 rejects the layer.
        If TypeOf pRend Is IUniqueValueRenderer Then
            Dim pRendC As IRendererClasses = pRend

            pUV = pRend
            If pUV.UseDefaultSymbol Then
                If pRendC.ClassCount - 1 <> pUV.ValueCount Then
                    pMsg = "Grouped Values Not Allowed!" & vbCrLf & _
                        "It appears that a number of legend values have been grouped to use the same symbol." & vbCrLf & _
                        "Due to an issue with ESRI's implementation of grouping, this tool does not work with grouped values." & vbCrLf & vbCrLf & _
                        "Please ungroup legend values and try again."
                    GoTo Failure
                End If
            Else
                If pRendC.ClassCount <> pUV.ValueCount Then
                    pMsg = "Grouped Values Not Allowed!" & vbCrLf & _
                        "It appears that a number of legend values have been grouped to use the same symbol." & vbCrLf & _
                        "Due to an issue with ESRI's implementation of grouping, this tool does not work with grouped values." & vbCrLf & vbCrLf & _
                        "Please ungroup legend values and try again."
                    GoTo Failure
                End If
            End If
        End If
        Dim pFC As IFeatureClass
        Dim pFL As IFeatureLayer
        Dim pDSC As IDataLayer
        Dim pDSN As IDatasetName
        Dim pFN As Short
        Dim pList As Collection
        Dim pItem As Collection
        Dim pDisplayTable As IDisplayTable
        Dim pFields As IFields
        Dim pFieldType As String
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pOperator As String
        Dim pSummaryMethod As String
        Dim pMessage As String
        Dim pCurrentFieldName As String

        pGeoFeatureLayer = pLayer
        pFC = pGeoFeatureLayer.FeatureClass
        pFL = pLayer
        pDisplayTable = pFL
        ' The joined display table is used for field checks when the layer has a join, otherwise
        ' the feature class; the label routines pick their table the same way.
        Dim pDisplayADOTable As ITable = pDisplayTable.DisplayTable
        If TypeOf pDisplayTable.DisplayTable Is IRelQueryTable Then
            pDisplayADOTable = pDisplayTable.DisplayTable
            m_bIsJoinedTable = True
        Else
            pDisplayADOTable = pFC
            m_bIsJoinedTable = False
        End If
        pDSC = pFL
        pDSN = pDSC.DataSourceName
        m_sDSName = pDSN.Name
        m_sDSCategory = pDSN.Category
        ' Category text is matched by substring without case; any category other than personal
        ' geodatabase or shapefile gets no delimiters.
        If InStr(1, m_sDSCategory, "Personal Geodatabase", CompareMethod.Text) > 0 Then
            m_sFieldDelimiterLeft = "["
            m_sFieldDelimiterRight = "]"
            m_sJoinedFieldDelimiterLeft = Chr(34)
            m_sJoinedFieldDelimiterRight = Chr(34)
        ElseIf InStr(1, m_sDSCategory, "Shapefile", CompareMethod.Text) > 0 Then
            m_sFieldDelimiterLeft = Chr(34)
            m_sFieldDelimiterRight = Chr(34)
            m_sJoinedFieldDelimiterLeft = Chr(34)
            m_sJoinedFieldDelimiterRight = Chr(34)
        ElseIf InStr(1, m_sDSCategory, "ArcSDE", CompareMethod.Text) > 0 Then
            m_sFieldDelimiterLeft = ""
            m_sFieldDelimiterRight = ""
            m_sJoinedFieldDelimiterLeft = ""
            m_sJoinedFieldDelimiterRight = ""
        ElseIf InStr(1, m_sDSCategory, "ArcIMS", CompareMethod.Text) > 0 Then
            m_sFieldDelimiterLeft = ""
            m_sFieldDelimiterRight = ""
            m_sJoinedFieldDelimiterLeft = ""
            m_sJoinedFieldDelimiterRight = ""
        Else
            m_sFieldDelimiterLeft = ""
            m_sFieldDelimiterRight = ""
            m_sJoinedFieldDelimiterLeft = ""
            m_sJoinedFieldDelimiterRight = ""
        End If
        pFields = pDisplayADOTable.Fields
        '
        'evaluates expressions and builds parts collection
        '
        If EvaluateExpression(pExpression) = False Then
            GoTo Failure
        End If
        '
        Dim pPart As Collection
        ' Each field part is checked: it must exist in the chosen table, must not be geometry or
        ' blob, and its first modifier must be a statistic that suits its type.
        For Each pPart In pPartsList
            pOperator = pPart(1)
            If pOperator = "Field" Then
                pCurrentFieldName = pPart(2)
                ' FindField returns -1 for a name the table lacks.
                pFN = pDisplayADOTable.FindField(pCurrentFieldName)
                If pFN = -1 Then
                    pMsg = "Field """ & pCurrentFieldName & """ does not exist in attribute table!"
                    GoTo Failure
                End If
                ' In a joined table field names carry a table prefix, taken as the text before the
                ' first dot; a prefix other than the dataset name marks the expression as using
                ' joined fields. A name without a dot makes Left raise and ends in Failure2.
                If m_bIsJoinedTable Then
                    Dim s As String
                    s = Left(pCurrentFieldName, InStr(pCurrentFieldName, ".", CompareMethod.Text) - 1)
                    If StrComp(s, m_sDSName, CompareMethod.Text) <> 0 Then
                        m_bHasJoinedFields = True
                    End If
                End If
                pFieldType = pDisplayADOTable.Fields.Field(CInt(pFN)).Type
                Select Case pFieldType
                    Case esriFieldType.esriFieldTypeGeometry, esriFieldType.esriFieldTypeBlob
                        pMsg = "Field """ & pCurrentFieldName & """: geometry and blob field types are not supported by this tool!"
                        GoTo Failure
                End Select
                pList = pPart(3)
                ' The first modifier after the field decides the statistic; formatting modifiers
                ' may only follow it. A field with no modifier carries NONE and is rejected below.
                pSummaryMethod = pList(1).Item(1)
                Select Case pSummaryMethod
                    ' First, Last and Count also accept string and date fields.
                    Case "First", "Last", "Count"
                        Select Case pFieldType
                            Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeOID, esriFieldType.esriFieldTypeDate
                            Case Else
                                pMsg = "Field """ & pCurrentFieldName & """ field type does not support selected summary method!"
                                GoTo Failure
                        End Select
                    ' Numeric statistics accept only integer, float and object-ID fields.
                    Case "Average", "Maximum", "Minimum", "StdDev", "Sum", "Variance"
                        Select Case pFieldType
                            Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeOID
                            Case Else
                                pMsg = "Field """ & pCurrentFieldName & """ field type does not support selected summary method!"
                                GoTo Failure
                        End Select
                    Case Else
                        pMsg = "Field """ & pCurrentFieldName & """ does not have an appropriate summary method!"
                        GoTo Failure
                End Select
            End If
        Next
        ' A join combined with a multi-field unique value renderer is refused; the join path of
        ' MakeUniqueRendererLabels writes its filters from Field(0) only.
        If TypeOf pRend Is IUniqueValueRenderer Then
            If m_bIsJoinedTable Then
                If pUV.FieldCount > 1 Then
                    pMsg = "Joined tables are not supported with multi-field unique value legends!"
                    GoTo Failure

                End If
            End If
        End If
        ' The sample run uses MakeSimpleRendererLabel in sample mode for any renderer type, so the
        ' label covers all rows the options select rather than one class, and LEGEND tokens draw
        ' from the simple label or the first class. It also replaces pLabels with an empty
        ' collection and uses any search geometry left from an earlier MakeLabels.
        If pMakeSampleLabel Then
            If MakeSimpleRendererLabel(pLayer, 10, True) = False Then GoTo Failure2
            If pPopupResults Then
                pMessage = "SAMPLE LABEL: " & pSampleLabel & vbCrLf & vbCrLf
                If pShowLabelingInstructions Then
                    pMessage = pMessage & "Labeling Instructions:" & vbCrLf
                    Dim pFirstTime As Boolean = False
                    For Each pPart In pPartsList
                        Dim sTemp As String
                        ' pFirstTime starts False, so the first part is introduced with PUT and
                        ' every later one with AND.
                        If pFirstTime Then
                            pMessage = pMessage & vbTab & "AND" & vbTab
                        Else
                            pMessage = pMessage & vbTab & "PUT" & vbTab
                        End If
                        pOperator = pPart(1)
                        pCurrentFieldName = pPart(2)
                        If pOperator = "Field" Then
                            pList = pPart(3)
                            ' Within a field, the first modifier is printed with the field name
                            ' and each later one on its own FORMAT line with both parameters.
                            Dim pFirst As Boolean = False
                            For Each pItem In pList
                                If pFirst Then
                                    pMessage = pMessage & vbTab & vbTab
                                    pMessage = pMessage & vbTab & "FORMAT:" & pItem(1) & "," & pItem(2) & "," & pItem(3) & vbCrLf
                                    pFirst = True
                                Else
                                    pMessage = pMessage & UCase(pOperator) & ":" & pCurrentFieldName & "," & pItem(1) & vbCrLf
                                    pFirst = True
                                End If
                            Next
                        Else
                            If pOperator = "LEGEND" Then
                                sTemp = pPart(2)
                                pMessage = pMessage & UCase(pOperator) & ":" & sTemp & vbCrLf
                            Else
                                sTemp = pPart(2)
                                pMessage = pMessage & UCase(pOperator) & ":" & Chr(34) & sTemp & Chr(34) & vbCrLf
                            End If
                        End If
                        pFirstTime = True
                    Next
                End If
                MsgBox(pMessage, MsgBoxStyle.Information, "Valid Expression")
            End If
        End If
        pStatus = True
        Return (pStatus)
' Failure shows the pMsg already set by a check; Failure2 is the runtime-error handler and takes
' the text from Err.
Failure:
        If pPopupResults Then MsgBox(pMsg, MsgBoxStyle.Critical, "Invalid Expression!")
        pStatus = False
        Return (pStatus)
Failure2:
        pMsg = Err.Description
        If pMsg = "" Then pMsg = "Unknown Error in VerifyExpression!"
        If pPopupResults Then MsgBox(pMsg, MsgBoxStyle.Critical, "Invalid Expression!")
        pStatus = False
        Return (pStatus)
    End Function
#End Region

#Region "Expression Evaluation"
    ''' <summary>
    ''' Splits the expression into pPartsList by scanning for square brackets: text outside brackets
    ''' goes through EvaluateText, and each bracketed name becomes a Field part with the modifiers
    ''' read after it. Returns False with pMsg set for empty input, unbalanced or nested brackets,
    ''' empty brackets or bad modifiers. Example: "Total: [POP].Sum" yields a Text part "Total: "
    ''' and a Field part POP with modifier Sum.
    ''' </summary>
    Private Function EvaluateExpression(ByRef pExpression As String) As Boolean
        On Error GoTo Failure2
        Dim i As Integer
        Dim pLastBracket As String
        Dim pChar As String
        Dim pText As String
        Dim pTextStart As Integer
        Dim pItem As Collection
        Dim pFieldName As String
        Dim pHold As Collection
        Dim pOpenPos As Integer
        Dim pItems As Collection
        Dim pClosePos As Integer
        Dim pOperator As String
        Dim pOpenBracketPos As Integer
        '
        pPartsList = New Collection
        ' The list is started afresh just above so a new parse never keeps parts of an earlier
        ' one; this success text is overwritten by any failure.
        pMsg = "Expression is Valid"
        '
        pLastBracket = "None"
        i = 1
        pOpenBracketPos = 1
        pClosePos = 1
        ' Line breaks and tabs are removed from the caller's string as well, since it is passed
        ' ByRef; a $$NEWLINE token is what later becomes a line break in a label.
        pExpression = Replace(pExpression, vbCrLf, "")
        pExpression = Replace(pExpression, vbLf, "")
        pExpression = Replace(pExpression, vbCr, "")
        pExpression = Replace(pExpression, vbTab, "")
        If pExpression = "" Then
            pMsg = "Expression is empty."
            GoTo Failure
        ElseIf InStr(1, pExpression, "[") = 0 And InStr(1, pExpression, "]") = 0 Then
            pMsg = "Expression is Valid but contains no fields!"
            pItems = EvaluateText(pExpression)
            For Each pItem In pItems
                pPartsList.Add(pItem)
            Next
        Else
            If InStr(1, pExpression, "[") > 0 And InStr(1, pExpression, "]") = 0 Then
                pMsg = "Missing close bracket(""]"") on field name."
                GoTo Failure
            End If
            If InStr(1, pExpression, "[") = 0 And InStr(1, pExpression, "]") > 0 Then
                pMsg = "Missing open bracket(""["") on field name."
                GoTo Failure
            End If
            '
            'expression has start and stop brackets
            '
            Do Until i > Len(pExpression) + 1
                pChar = Mid(pExpression, i, 1)
                ' On an opening bracket, any text since the previous closing bracket is emitted
                ' first, keeping parts in reading order.
                If pChar = "[" Then
                    If pLastBracket = "Open" Then
                        pMsg = "Missing close bracket (""]"") or nested field names!"
                        GoTo Failure
                    ElseIf pLastBracket = "Close" Then
                        pTextStart = pClosePos + 1
                        pText = Mid(pExpression, pTextStart, i - pTextStart)
                        pItems = EvaluateText(pText)
                        For Each pItem In pItems
                            pPartsList.Add(pItem)
                        Next
                    End If
                    ' Leading text before the first bracket is emitted once, when that bracket is
                    ' reached.
                    If pLastBracket = "None" And i > 1 Then
                        pText = Mid(pExpression, 1, i - 1)
                        pItems = EvaluateText(pText)
                        For Each pItem In pItems
                            pPartsList.Add(pItem)
                        Next
                    End If
                    pLastBracket = "Open"
                    pOpenBracketPos = i
                End If
                If pChar = "]" Then
                    If pLastBracket = "Close" Then
                        pMsg = "Missing Open bracket (""["") or nested field names!"
                        GoTo Failure
                    ElseIf pLastBracket = "None" Then
                        pMsg = "Missing close bracket (""]"") or nested field names!"
                        GoTo Failure
                    ElseIf pLastBracket = "Open" Then
                        'this section of code evaluates the field name parts
                        If i = pOpenBracketPos + 1 Then
                            pMsg = "Empty Field name brackets (""[ ]"")!"
                            GoTo Failure
                        End If
                        pOperator = "Field"
                        pOpenPos = pOpenBracketPos + 1
                        pFieldName = Mid(pExpression, pOpenPos, i - pOpenPos)
                        pItem = New Collection
                        pItem.Add("NONE")
                        pItem.Add("")
                        pItem.Add("")
                        pItems = New Collection
                        pItems.Add(pItem)
                        ' EvaluateFieldModifiers reads the modifiers after the bracket and returns
                        ' (ok flag, message, index of the last character consumed, modifier list);
                        ' setting i to that index lets the scan resume after the modifiers. For
                        ' "[POP].Sum" the bracket at 5 moves i to 9.
                        pHold = EvaluateFieldModifiers(pExpression, i, pOpenBracketPos)
                        If TypeOf pHold Is Collection Then
                            If pHold.Count = 0 Then
                                pMsg = "Unknown error evaluating expression!"
                                GoTo Failure
                            Else
                                If pHold.Item(1) Then
                                    i = pHold.Item(3)
                                    pItems = pHold.Item(4)
                                Else
                                    pMsg = pHold.Item(2)
                                    GoTo Failure
                                End If
                            End If
                        Else
                            pMsg = "Unknown error evaluating expression!"
                            GoTo Failure
                        End If
                        pItem = New Collection
                        pItem.Add(pOperator)
                        pItem.Add(pFieldName)
                        pItem.Add(pItems)
                        pPartsList.Add(pItem)
                    End If
                    pLastBracket = "Close"
                    pClosePos = i
                End If
                ' At the last character, text after the final closing bracket is emitted; with i
                ' equal to pClosePos there is no trailing text.
                If i = Len(pExpression) Then
                    If pLastBracket = "Close" Then
                        If i > pClosePos Then
                            pTextStart = pClosePos + 1
                            pText = Mid(pExpression, pTextStart, i - pTextStart + 1)
                            pItems = EvaluateText(pText)
                            For Each pItem In pItems
                                pPartsList.Add(pItem)
                            Next
                        End If
                    End If
                End If
                i = i + 1
            Loop
            ' An opening bracket still waiting at the end means the last field was never closed.
            If pLastBracket = "Open" Then
                pMsg = "Missing close bracket (""]"")!"
                GoTo Failure
            End If
        End If

        pStatus = True
        Return pStatus
Failure:
        pStatus = False
        Return pStatus
Failure2:
        pMsg = Err.Description
        If pMsg = "" Then pMsg = "Unknown Error in EvaluateExpression!"
        pStatus = False
        Return (pStatus)
    End Function

    ''' <summary>
    ''' Reads the chain of dot modifiers that follows a closing bracket at pOffset, advancing
    ''' pOffset to the last character consumed, and returns (True or False, message, new offset,
    ''' modifier list). The loop tries each modifier name against the text right after pOffset and
    ''' stops at the first position where none matches, so anything else after the field is left to
    ''' the caller as literal text.
    ''' </summary>
    Private Function EvaluateFieldModifiers(ByRef pExpression As String, ByRef pOffset As Integer, ByRef pOpenBracketOffset As Integer) As Collection
        pMsg = "Unknown Error Evaluating Expression"
        On Error GoTo Failure
        Dim pHoldItems As Collection
        Dim pHoldItem As Collection
        Dim pStartPoint As Integer
        Dim pItems As Collection
        Dim pField As String
        pStartPoint = pOpenBracketOffset + 1
        pField = Mid(pExpression, pStartPoint, pOffset - pStartPoint)
        pItems = New Collection
        Dim pWorked As Boolean = True
        Dim pLen As Integer
        Dim pCheck As String
        Dim pParen As String
        Dim pFormatColons
        Dim pClosePos As Integer
        Dim i As Integer
        Dim j As Integer
        Dim LenFormat As Integer
        Dim pHoldParts
        Dim pParameters
        Dim k As Integer
        Dim pHoldParameter
        Dim pParameter1
        Dim pHoldParameter2
        Dim pParameter2
        ' Each pass consumes at most one modifier; pWorked stays False when nothing matches and
        ' ends the loop.
        Do While pWorked
            pWorked = False
            pLen = pOffset + 1

            ' Names compare without case under Option Compare Text, so .sum works like .Sum. Near
            ' the end of the string Mid returns fewer characters, which simply fails to match.
            pCheck = Mid$(pExpression, pLen, 8)
            Select Case pCheck
                Case ".Average"
                    pHoldItem = New Collection
                    pHoldItem.Add("Average")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 8
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 6)
            Select Case pCheck
                Case ".Count"
                    pHoldItem = New Collection
                    pHoldItem.Add("Count")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 6
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 6)
            Select Case pCheck
                Case ".First"
                    pHoldItem = New Collection
                    pHoldItem.Add("First")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 6
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 5)
            Select Case pCheck
                Case ".Last"
                    pHoldItem = New Collection
                    pHoldItem.Add("Last")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 5
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 8)
            Select Case pCheck
                Case ".Maximum"
                    pHoldItem = New Collection
                    pHoldItem.Add("Maximum")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 8
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 8)
            Select Case pCheck
                Case ".Minimum"
                    pHoldItem = New Collection
                    pHoldItem.Add("Minimum")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 8
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 7)
            Select Case pCheck
                Case ".StdDev"
                    pHoldItem = New Collection
                    pHoldItem.Add("StdDev")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 7
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 4)
            Select Case pCheck
                Case ".Sum"
                    pHoldItem = New Collection
                    pHoldItem.Add("Sum")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 4
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 9)
            Select Case pCheck
                Case ".Variance"
                    pHoldItem = New Collection
                    pHoldItem.Add("Variance")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 9
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 4)
            Select Case pCheck
                Case ".Abs"
                    pHoldItem = New Collection
                    pHoldItem.Add("Abs")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 4
                    pWorked = True
                    GoTo SkipChecks
            End Select

            ' FormatCurrency and FormatNumber are tested before Format; otherwise their shared
            ' prefix would match .Format and leave the rest of the name as text.
            pCheck = Mid$(pExpression, pLen, 15)
            Select Case pCheck
                Case ".FormatCurrency"
                    pHoldItem = New Collection
                    pHoldItem.Add("FormatCurrency")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 15
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 13)
            Select Case pCheck
                Case ".FormatNumber"
                    ' The opening parenthesis must follow the name directly; the argument is the
                    ' text up to the first closing parenthesis after it and must be numeric.
                    ' Example: for "[A].FormatNumber(2)" the bracket is at 3, the parenthesis at
                    ' 17, the argument is "2" and the new offset 3 + 14 + 2 = 19 is the closing
                    ' parenthesis.
                    i = pLen + 13
                    pParen = Mid$(pExpression, i, 1)
                    If pParen <> "(" Then
                        pStatus = False
                        pMsg = "Improper "".FormatNumber(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    LenFormat = Len(pExpression)
                    j = LenFormat - i
                    pHoldParts = Right$(pExpression, j)
                    pFormatColons = InStr(1, pHoldParts, ")", CompareMethod.Text)
                    If pFormatColons = 0 Then
                        pStatus = False
                        pMsg = "Improper "".FormatNumber(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    pHoldParts = Left$(pHoldParts, pFormatColons - 1)
                    If IsNumeric(pHoldParts) = False Then
                        pStatus = False
                        pMsg = "Improper "".FormatNumber(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    Else
                        pParameters = CInt(pHoldParts)
                    End If

                    pHoldItem = New Collection
                    pHoldItem.Add("FormatNumber")
                    pHoldItem.Add(pParameters)
                    pHoldItem.Add("")
                    pOffset = pOffset + 14 + pFormatColons
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 7)
            Select Case pCheck
                Case ".Format"
                    ' Format takes any text up to the first closing parenthesis as its pattern,
                    ' unchecked, so a pattern cannot itself contain a closing parenthesis; the new
                    ' offset is the position of that parenthesis.
                    i = pLen + 7
                    pParen = Mid$(pExpression, i, 1)
                    If pParen <> "(" Then
                        pStatus = False
                        pMsg = "Improper "".Format(Instructions)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    LenFormat = Len(pExpression)
                    j = LenFormat - i
                    pHoldParts = Right$(pExpression, j)
                    pFormatColons = InStr(1, pHoldParts, ")", CompareMethod.Text)
                    If pFormatColons = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Format(Instructions)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    pParameters = Left$(pHoldParts, pFormatColons - 1)
                    pHoldItem = New Collection
                    pHoldItem.Add("Format")
                    pHoldItem.Add(pParameters)
                    pHoldItem.Add("")
                    pOffset = pOffset + 8 + pFormatColons
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 6)
            Select Case pCheck
                Case ".LCase"
                    pHoldItem = New Collection
                    pHoldItem.Add("LCase")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 6
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 5)
            Select Case pCheck
                Case ".Left"
                    ' Left, Right, Round and Spaces follow the FormatNumber pattern with one
                    ' numeric argument; each offset step is the name length plus one for the
                    ' parenthesis, plus the distance to the closing one.
                    i = pLen + 5
                    pParen = Mid$(pExpression, i, 1)
                    If pParen <> "(" Then
                        pStatus = False
                        pMsg = "Improper "".Left(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    LenFormat = Len(pExpression)
                    j = LenFormat - i
                    pHoldParts = Right$(pExpression, j)
                    pFormatColons = InStr(1, pHoldParts, ")", CompareMethod.Text)
                    If pFormatColons = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Left(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    pHoldParts = Left$(pHoldParts, pFormatColons - 1)
                    If IsNumeric(pHoldParts) = False Then
                        pStatus = False
                        pMsg = "Improper "".Left(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    Else
                        pParameters = CInt(pHoldParts)
                    End If

                    pHoldItem = New Collection
                    pHoldItem.Add("Left")
                    pHoldItem.Add(pParameters)
                    pHoldItem.Add("")
                    pOffset = pOffset + 6 + pFormatColons
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 6)
            Select Case pCheck
                Case ".LTrim"
                    pHoldItem = New Collection
                    pHoldItem.Add("LTrim")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 6
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 4)

            Select Case pCheck
                Case ".Mid"
                    ' Mid needs two numeric arguments split at a comma. Example: "[A].Mid(2,3)"
                    ' gives 2 and 3, and the offset moves from 3 to 3 + 5 + 4 = 12, the closing
                    ' parenthesis.
                    i = pLen + 4
                    pParen = Mid$(pExpression, i, 1)
                    If pParen <> "(" Then
                        pStatus = False
                        pMsg = "Improper "".Mid(0,0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    LenFormat = Len(pExpression)
                    j = LenFormat - i
                    pHoldParts = Right$(pExpression, j)
                    pClosePos = InStr(1, pHoldParts, ")", CompareMethod.Text)
                    If pClosePos = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Mid(0,0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    ' The comma is searched in the whole remaining text, so a comma only beyond
                    ' the closing parenthesis yields a first argument containing that parenthesis,
                    ' which then fails the numeric check.
                    j = InStr(1, pHoldParts, ",", CompareMethod.Text)
                    If j = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Mid(0,0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    pHoldParameter = Left$(pHoldParts, j - 1)
                    If IsNumeric(pHoldParameter) = False Then
                        pStatus = False
                        pMsg = "Improper "".Mid(0,0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    Else
                        pParameter1 = CInt(pHoldParameter)
                    End If
                    LenFormat = Len(pHoldParts)
                    k = LenFormat - j
                    pHoldParameter2 = Right$(pHoldParts, k)
                    pFormatColons = InStr(1, pHoldParameter2, ")", CompareMethod.Text)
                    If pFormatColons = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Mid(0,0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    pHoldParameter2 = Left$(pHoldParameter2, pFormatColons - 1)
                    If IsNumeric(pHoldParameter2) = False Then
                        pStatus = False
                        pMsg = "Improper "".Mid(0,0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    Else
                        pParameter2 = CInt(pHoldParameter2)
                    End If
                    pHoldItem = New Collection
                    pHoldItem.Add("Mid")
                    pHoldItem.Add(pParameter1)
                    pHoldItem.Add(pParameter2)
                    pOffset = pOffset + 5 + pClosePos
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 8)

            Select Case pCheck
                Case ".Replace"
                    ' Replace takes two text arguments: the search text runs to the first comma
                    ' and the replacement from there to the next closing parenthesis, so the
                    ' search text cannot hold a comma and neither can hold a closing parenthesis.
                    ' Neither is checked further.
                    i = pLen + 8
                    pParen = Mid$(pExpression, i, 1)
                    If pParen <> "(" Then
                        pStatus = False
                        pMsg = "Improper "".Replace(Search,Replace)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    LenFormat = Len(pExpression)
                    j = LenFormat - i
                    pHoldParts = Right$(pExpression, j)
                    pClosePos = InStr(1, pHoldParts, ")", CompareMethod.Text)
                    If pClosePos = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Replace(Search,Replace))"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    j = InStr(1, pHoldParts, ",", CompareMethod.Text)
                    If j = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Replace(Search,Replace)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    pHoldParameter = Left$(pHoldParts, j - 1)
                    pParameter1 = pHoldParameter
                    LenFormat = Len(pHoldParts)
                    k = LenFormat - j
                    pHoldParameter2 = Right$(pHoldParts, k)
                    pFormatColons = InStr(1, pHoldParameter2, ")", CompareMethod.Text)
                    If pFormatColons = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Replace(Search,Replace)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    pHoldParameter2 = Left$(pHoldParameter2, pFormatColons - 1)
                    pParameter2 = pHoldParameter2

                    pHoldItem = New Collection
                    pHoldItem.Add("Replace")
                    pHoldItem.Add(pParameter1)
                    pHoldItem.Add(pParameter2)
                    ' The offset uses the first closing parenthesis after the opening one, the
                    ' same one that ends the replacement text.
                    pOffset = pOffset + 9 + pClosePos
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 6)
            Select Case pCheck
                Case ".Right"
                    i = pLen + 6
                    pParen = Mid$(pExpression, i, 1)
                    If pParen <> "(" Then
                        pStatus = False
                        pMsg = "Improper "".Right(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    LenFormat = Len(pExpression)
                    j = LenFormat - i
                    pHoldParts = Right$(pExpression, j)
                    pFormatColons = InStr(1, pHoldParts, ")", CompareMethod.Text)
                    If pFormatColons = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Right(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    pHoldParts = Left$(pHoldParts, pFormatColons - 1)
                    If IsNumeric(pHoldParts) = False Then
                        pStatus = False
                        pMsg = "Improper "".Right(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    Else
                        pParameters = CInt(pHoldParts)
                    End If

                    pHoldItem = New Collection
                    pHoldItem.Add("Right")
                    pHoldItem.Add(pParameters)
                    pHoldItem.Add("")
                    pOffset = pOffset + 7 + pFormatColons
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 6)

            Select Case pCheck
                Case ".Round"
                    i = pLen + 6
                    pParen = Mid$(pExpression, i, 1)
                    If pParen <> "(" Then
                        pStatus = False
                        pMsg = "Improper "".Round(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    LenFormat = Len(pExpression)
                    j = LenFormat - i
                    pHoldParts = Right$(pExpression, j)
                    pFormatColons = InStr(1, pHoldParts, ")", CompareMethod.Text)
                    If pFormatColons = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Round(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    pHoldParts = Left$(pHoldParts, pFormatColons - 1)
                    If IsNumeric(pHoldParts) = False Then
                        pStatus = False
                        pMsg = "Improper "".Round(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    Else
                        pParameters = CInt(pHoldParts)
                    End If

                    pHoldItem = New Collection
                    pHoldItem.Add("Round")
                    pHoldItem.Add(pParameters)
                    pHoldItem.Add("")
                    pOffset = pOffset + 7 + pFormatColons
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 6)
            Select Case pCheck
                Case ".RTrim"
                    pHoldItem = New Collection
                    pHoldItem.Add("RTrim")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 6
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 7)
            Select Case pCheck
                Case ".Spaces"
                    i = pLen + 7
                    pParen = Mid$(pExpression, i, 1)
                    If pParen <> "(" Then
                        pStatus = False
                        pMsg = "Improper "".Spaces(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    LenFormat = Len(pExpression)
                    j = LenFormat - i
                    pHoldParts = Right$(pExpression, j)
                    pFormatColons = InStr(1, pHoldParts, ")", CompareMethod.Text)
                    If pFormatColons = 0 Then
                        pStatus = False
                        pMsg = "Improper "".Spaces(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    End If
                    pHoldParts = Left$(pHoldParts, pFormatColons - 1)
                    If IsNumeric(pHoldParts) = False Then
                        pStatus = False
                        pMsg = "Improper "".Spaces(0)"" formatting statement after [" & pField & "] Field!"
                        GoTo Failure
                    Else
                        pParameters = CInt(pHoldParts)
                    End If

                    pHoldItem = New Collection
                    pHoldItem.Add("Spaces")
                    pHoldItem.Add(pParameters)
                    pHoldItem.Add("")
                    pOffset = pOffset + 8 + pFormatColons
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 6)
            Select Case pCheck
                Case ".TCase"
                    pHoldItem = New Collection
                    pHoldItem.Add("TCase")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 6
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 5)
            Select Case pCheck
                Case ".Trim"
                    pHoldItem = New Collection
                    pHoldItem.Add("Trim")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 5
                    pWorked = True
                    GoTo SkipChecks
            End Select

            pCheck = Mid$(pExpression, pLen, 6)
            Select Case pCheck
                Case ".UCase"
                    pHoldItem = New Collection
                    pHoldItem.Add("UCase")
                    pHoldItem.Add("")
                    pHoldItem.Add("")
                    pOffset = pOffset + 6
                    pWorked = True
                    GoTo SkipChecks
            End Select

' Every matching branch jumps here, so each matched modifier is appended in the order written.
SkipChecks:
            If pWorked = True Then
                pItems.Add(pHoldItem)
            End If
        Loop
        '
        If pItems.Count = 0 Then
            pHoldItem = New Collection
            pHoldItem.Add("NONE")
            pHoldItem.Add("")
            pHoldItem.Add("")
            pItems.Add(pHoldItem)
        End If
        pStatus = True
        pMsg = "Successfully created formatting statement"
        pHoldItems = New Collection
        pHoldItems.Add(pStatus)
        pHoldItems.Add(pMsg)
        pHoldItems.Add(pOffset)
        pHoldItems.Add(pItems)
        EvaluateFieldModifiers = pHoldItems
        Exit Function
' Failure keeps pMsg from the failing check and returns the same four-item shape with False, so
' the caller can read items 1 and 2 either way.
Failure:
        pStatus = False
        pHoldItems = New Collection
        pHoldItems.Add(pStatus)
        pHoldItems.Add(pMsg)
        pHoldItems.Add(pOffset)
        pHoldItems.Add(pItems)
        EvaluateFieldModifiers = pHoldItems
    End Function

    ''' <summary>
    ''' Splits literal text on $$ markers: $$LABEL and $$VALUE become LEGEND parts, text around them
    ''' becomes Text parts, and any other $$ sequence stays in the text. Example: "Class $$LABEL: "
    ''' gives Text "Class ", LEGEND "LABEL" and Text ": ".
    ''' </summary>
    Private Function EvaluateText(ByRef pTextString As String) As Collection
        Dim i As Integer
        Dim pChecker As String
        Dim pHoldItem As Collection
        Dim pText As String
        '
        Dim pHoldItems As New Collection
        i = InStr(1, pTextString, "$$")
        Do Until i <= 0
            pText = Left(pTextString, i - 1)
            pChecker = Mid(pTextString, i + 2, 5)
            ' The five characters after $$ are compared without case, so $$label is also a token,
            ' stored as typed; later checks against "LABEL" and "VALUE" also ignore case.
            If pChecker = "LABEL" Or pChecker = "VALUE" Then
                If Not pText = "" Then
                    pHoldItem = New Collection
                    pHoldItem.Add("Text")
                    pHoldItem.Add(pText)
                    pHoldItems.Add(pHoldItem)
                End If
                pHoldItem = New Collection
                pHoldItem.Add("LEGEND")
                pHoldItem.Add(pChecker)
                pHoldItems.Add(pHoldItem)
                ' Drops the prefix and the seven-character token: i - 1 characters of text plus 7
                ' equals i + 6.
                pTextString = Right(pTextString, Len(pTextString) - (i + 6))
            Else
                ' For any other $$, the text through the two dollar signs is emitted and scanning
                ' continues after them; "A$$NEWLINEB" gives Text "A$$" and Text "NEWLINEB", which
                ' rejoin as $$NEWLINE when the label is concatenated and are then turned into a
                ' line break.
                pText = Left(pTextString, i + 1)
                pHoldItem = New Collection
                pHoldItem.Add("Text")
                pHoldItem.Add(pText)
                pHoldItems.Add(pHoldItem)
                pTextString = Right(pTextString, Len(pTextString) - (i + 1))
            End If
            i = InStr(1, pTextString, "$$")
        Loop
        ' Whatever follows the last token is emitted as a final Text part; an empty remainder adds
        ' nothing.
        If Not pTextString = "" Then
            pHoldItem = New Collection
            pHoldItem.Add("Text")
            pHoldItem.Add(pTextString)
            pHoldItems.Add(pHoldItem)
        End If
        EvaluateText = pHoldItems
    End Function
#End Region

#Region "Make Labels"
    ''' <summary>
    ''' Builds one label for the whole set of rows the options select: collects the field names,
    ''' runs a single query, computes statistics, then walks pPartsList concatenating text, legend
    ''' tokens and modified statistics. In normal mode the result becomes the only entry of pLabels;
    ''' in sample mode, used by VerifyExpression, it goes to pSampleLabel. An empty row set yields
    ''' an empty label.
    ''' </summary>
    Private Function MakeSimpleRendererLabel(ByRef pLayer As ILayer, Optional ByRef pSampleRate As Object = -1, Optional ByRef pSampleOnly As Boolean = False) As Boolean
        On Error GoTo Failure
        Dim pCur As ICursor
        Dim pPart As Collection
        Dim pStatisticRead As Boolean
        Dim pItems As Collection
        Dim pItem As Collection
        Dim pValues As Collection
        Dim pCopy As String
        Dim pFeatureClass As IFeatureClass
        Dim pFeatCur As IFeatureCursor
        Dim pFeatLayer As IFeatureLayer
        Dim pFeatureLayerDefinition As IFeatureLayerDefinition
        Dim pFeatureSelection As IFeatureSelection
        Dim pQF As IQueryFilter
        Dim pStats As Collection
        Dim pNames As New Collection
        Dim pFieldName As String
        Dim pOperator As String
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pDisplayTable As IDisplayTable
        Dim pFieldValue
        Dim pFieldModifier As String
        Dim pParameter1
        Dim pParameter2
        Dim pSelectSet As ISelectionSet
        Dim pSet As ArrayList
        Dim pDisplayADOTable As ITable
        Dim sTempFilter As String
        Dim pLabel As String

        ' Field names are gathered once each; the name doubles as the Collection key, so a
        ' repeated field raises on Add and Resume Next skips it. Keys ignore case, so [Pop] and
        ' [POP] count as one field.
        For Each pPart In pPartsList
            pOperator = pPart(1)
            If pOperator = "Field" Then
                pFieldName = pPart(2)
                On Error Resume Next
                pNames.Add(pFieldName, pFieldName)
                On Error GoTo Failure
            End If
        Next

        pGeoFeatureLayer = pLayer
        pFeatLayer = pLayer
        pFeatureSelection = pFeatLayer
        pFeatureLayerDefinition = pFeatLayer
        pFeatureClass = pFeatLayer.FeatureClass
        pDisplayTable = pFeatLayer
        ' Joined layers read rows and fields from the display table so joined fields resolve;
        ' otherwise the feature class is used.
        If m_bIsJoinedTable Then
            pDisplayADOTable = pDisplayTable.DisplayTable
        Else
            pDisplayADOTable = pFeatureClass
        End If

        '
        'Spatial Query
        '
        pQF = New QueryFilter
        sTempFilter = ""

        ' The layer's definition expression is the only where clause here, since a simple renderer
        ' has no classes to filter by; an empty expression selects all rows.
        sTempFilter = pFeatureLayerDefinition.DefinitionExpression
        pQF.WhereClause = sTempFilter

        ' Without a search geometry, a definition selection set is searched, or the current
        ' selection instead when ApplySelectionSet is on and something is selected. With no
        ' definition selection set, a non-empty selection is searched only when ApplySelectionSet
        ' is on, else the whole table.
        If m_pSpatialQueryGeometry Is Nothing Then
            If Not pFeatureLayerDefinition.DefinitionSelectionSet Is Nothing Then
                If pApplySelectionSet And pFeatureSelection.SelectionSet.Count > 0 Then
                    pSelectSet = pFeatureSelection.SelectionSet
                Else
                    pSelectSet = pFeatureLayerDefinition.DefinitionSelectionSet
                End If
                pSelectSet.Search(pQF, False, pCur)
            Else
                If pApplySelectionSet And pFeatureSelection.SelectionSet.Count > 0 Then
                    pSelectSet = pFeatureSelection.SelectionSet
                    pSelectSet.Search(pQF, False, pCur)
                Else
                    pCur = pDisplayADOTable.Search(pQF, False)
                End If
            End If
            pSet = CursorToSet_TableRow(pCur)
        Else
            ' With a search geometry, the selection-set variant is used whenever a definition
            ' selection set exists or an applicable selection is present; otherwise the spatial
            ' query runs on the feature class and its features are mapped to display-table rows.
            Dim bDoPolygonSpatialQuery As Boolean = False
            If Not pFeatureLayerDefinition.DefinitionSelectionSet Is Nothing Then bDoPolygonSpatialQuery = True
            If pApplySelectionSet And pFeatureSelection.SelectionSet.Count > 0 Then bDoPolygonSpatialQuery = True
            If bDoPolygonSpatialQuery Then
                ' Extent options 1 and 3 ask for the contains relation, all others for intersects.
                If m_lExtentOption = 1 Or m_lExtentOption = 3 Then
                    pCur = SpatialQuerySelectionSet(pFeatLayer, m_pSpatialQueryGeometry, esriSpatialRelEnum.esriSpatialRelContains, sTempFilter)
                Else
                    pCur = SpatialQuerySelectionSet(pFeatLayer, m_pSpatialQueryGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, sTempFilter)
                End If
                pSet = CursorToSet_TableRow(pCur)
            Else
                If m_lExtentOption = 1 Or m_lExtentOption = 3 Then
                    pFeatCur = SpatialQuery(pFeatLayer, m_pSpatialQueryGeometry, esriSpatialRelEnum.esriSpatialRelContains, sTempFilter)
                Else
                    pFeatCur = SpatialQuery(pFeatLayer, m_pSpatialQueryGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, sTempFilter)
                End If
                pSet = CursorToSet_Features(pFeatCur, pDisplayTable)
            End If
        End If
        '
        'Get Field Statistics
        '
        pStats = New Collection
        ' GenerateFieldStatistics returns Nothing for an empty row set, which leads to an empty
        ' label below.
        pStats = GenerateFieldStatistics(pSet, pNames, pDisplayADOTable)
        If Not pStats Is Nothing Then

            Dim pRend As IFeatureRenderer
            pRend = pGeoFeatureLayer.Renderer
            For Each pPart In pPartsList

                pOperator = pPart(1)
                pFieldName = pPart(2)
                If pOperator = "Field" Then
                    pStatisticRead = False
                    pItems = pPart(3)
                    ' The first modifier picks a statistic by key, for example Sum, from the
                    ' field's results; each following modifier reshapes that value through
                    ' ModifyValue in the order written.
                    For Each pItem In pItems
                        If pStatisticRead Then
                            pFieldModifier = pItem(1)
                            pParameter1 = pItem(2)
                            pParameter2 = pItem(3)
                            pFieldValue = ModifyValue(pFieldValue, pFieldModifier, pParameter1, pParameter2)
                            pStatisticRead = True
                        Else
                            pValues = pStats.Item(pFieldName)
                            pFieldModifier = pItem(1)
                            pFieldValue = pValues.Item(pFieldModifier)
                            pStatisticRead = True
                        End If
                    Next
                    pCopy = pCopy & pFieldValue
                ElseIf pOperator = "LEGEND" Then
                    If pSampleOnly Then
                        If TypeOf pRend Is ISimpleRenderer Then
                            pLabel = pPart(2)
                            Dim pSR As ISimpleRenderer = pRend
                            If pLabel = "LABEL" Then pCopy = pCopy & pSR.Label
                        ElseIf TypeOf pRend Is IUniqueValueRenderer Then
                            pLabel = pPart(2)
                            Dim prc As IRendererClasses = pRend
                            Dim pUV As IUniqueValueRenderer = pRend
                            If pLabel = "LABEL" Then
                                pCopy = pCopy & prc.Class(0)
                            Else
                                pCopy = pCopy & pUV.Value(0)
                            End If
                        ElseIf TypeOf pRend Is IClassBreaksRenderer Then
                            pLabel = pPart(2)
                            Dim prc As IRendererClasses = pRend
                            Dim pCR As IClassBreaksRenderer = pRend
                            If pLabel = "LABEL" Then
                                pCopy = pCopy & prc.Class(0)
                            Else
                                pCopy = pCopy & pCR.Break(0)
                            End If
                        End If
                    Else
                        pLabel = pPart(2)
                        Dim pSR As ISimpleRenderer = pRend
                        If pLabel = "LABEL" Then pCopy = pCopy & pSR.Label
                    End If
                Else
                    pLabel = pPart(2)
                    pCopy = pCopy & pLabel
                End If
            Next
        Else
            pCopy = ""
        End If
        ' Line-break tokens become CR LF here, also when no wrapping follows.
        pCopy = Replace(pCopy, "$$NEWLINE", vbCrLf)
        If m_pWrapIfLongerThan > 0 Then pCopy = WrapText(pCopy, m_pWrapIfLongerThan)
        ' pLabels is replaced even in sample mode, so a sample run leaves it empty and any labels
        ' from an earlier MakeLabels are gone.
        pLabels = New Collection
        If pSampleOnly Then
            pSampleLabel = pCopy
        Else
            pLabels.Add(pCopy)
        End If
        Return True
Failure:
        pMsg = Err.Description
        If pMsg = "" Then pMsg = "Unknown Error in MakeSimpleRendererLabel!"
        pStatus = False
        Return pStatus
    End Function

    ''' <summary>
    ''' Applies one formatting modifier to a value and returns the result; unknown names, including
    ''' statistic names placed later in a chain, return the value unchanged. Any runtime error
    ''' returns the value as it was before the modifier, so one bad modifier does not stop label
    ''' building.
    ''' </summary>
    Private Function ModifyValue(ByRef pValue As Object, ByRef pModifier As String, ByRef pParameter1 As Object, ByRef pParameter2 As Object)
        On Error GoTo LeaveFunction
        Dim pHold As String
        Dim i

        ' Copy taken before any change, returned by the error path.
        Dim pNewValue = pValue
        Select Case pModifier
            Case "Abs"
                ' Abs, FormatCurrency, FormatNumber and Round act only on numeric values and pass
                ' text through; the text modifiers convert their input to a string. FormatCurrency
                ' uses the current culture's currency format.
                If IsNumeric(pValue) Then pValue = Math.Abs(pValue)
            Case "FormatCurrency"
                If IsNumeric(pValue) Then pValue = FormatCurrency(pValue)
            Case "Format"
                ' Format applies the pattern saved from .Format(...) through the VB6 compatibility
                ' Format, which accepts VB6-style pattern strings.
                pValue = VB6.Format(pValue, pParameter1)
            Case "FormatNumber"
                If IsNumeric(pValue) Then pValue = FormatNumber(pValue, pParameter1)
            Case "LCase"
                pValue = LCase(pValue)
            Case "Left"
                pValue = Left(pValue, pParameter1)
            Case "LTrim"
                pValue = LTrim(pValue)
            Case "Mid"
                pValue = Mid(pValue, pParameter1, pParameter2)
            Case "Replace"
                pValue = Replace(pValue, pParameter1, pParameter2)
            Case "Right"
                pValue = Right(pValue, pParameter1)
            Case "Round"
                ' Math.Round rounds halves to the nearest even digit by default, so Round(0) turns
                ' 2.5 into 2 and 3.5 into 4.
                If IsNumeric(pValue) Then pValue = Math.Round(pValue, pParameter1)
            Case "RTrim"
                pValue = RTrim(pValue)
            ' The spacer is parameter 1 spaces long and follows every character, including the
            ' last: Spaces(1) on "AB" gives "A B ".
            Case "Spaces"
                pHold = ""
                Dim pTemp As String = ""
                'Build the spacer string
                For i = 1 To pParameter1
                    pHold = pHold & " "
                Next

                'Insert the spacer after each character of the value
                For i = 1 To Len(pValue)
                    pTemp = pTemp & Mid(pValue, i, 1) & pHold
                Next

                pValue = pTemp
            Case "TCase"
                ' ProperCase capitalises the first letter of each word and lowers the rest.
                pValue = StrConv(pValue, VbStrConv.ProperCase)
            Case "Trim"
                pValue = Trim(pValue)
            Case "UCase"
                pValue = UCase(pValue)
        End Select
        ModifyValue = pValue
        Exit Function
LeaveFunction:
        ModifyValue = pNewValue

    End Function

    ''' <summary>
    ''' Builds one label per unique value class. A first pass runs one query per class, combining
    ''' the definition expression with that class's filter and the selection or geometry options,
    ''' and stores the statistics keyed by class index with a Skipped flag; a second pass assembles
    ''' labels in class order. A class with no rows gets its value, or $$ALLOTHERVALUES for the
    ''' default class, as label and sets pSkipped.
    ''' </summary>
    Private Function MakeUniqueRendererLabels(ByRef pLayer As ILayer) As Boolean
        On Error GoTo Failure
        Dim pValue
        Dim pStatisticRead As Boolean
        Dim pPart As Collection
        Dim pItem As Collection
        Dim pFieldItem As Collection
        Dim pItems As Collection
        Dim pCur As ICursor
        Dim pFeatureClass As IFeatureClass
        Dim pFeatCur As IFeatureCursor
        Dim pFeatLayer As IFeatureLayer
        Dim pFeatureLayerDefinition As IFeatureLayerDefinition
        Dim pFeatureSelection As IFeatureSelection
        Dim pQF As IQueryFilter
        Dim pStats As Collection
        Dim pNames As New Collection
        Dim i
        Dim iClassCount As Integer
        Dim pFieldName As String
        Dim pOperator As String
        Dim pFieldModifier As String
        Dim pParameter1
        Dim pParameter2
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pDisplayTable As IDisplayTable
        Dim pSelectSet As ISelectionSet
        Dim pFieldValue
        Dim pDisplayADOTable As ITable
        Dim pField As IField
        Dim pBMR As IBivariateRenderer
        Dim pRend As IFeatureRenderer
        Dim pString As String
        Dim pClassFieldName As String
        Dim pFieldValues As Collection
        Dim pLabelPart As String
        Dim pHold As String
        Dim pSet As ArrayList
        Dim pFieldIndex
        Dim sTempFilter As String
        Dim sLabelPart As String
        '
        For Each pPart In pPartsList
            pOperator = pPart(1)
            If pOperator = "Field" Then
                pFieldName = pPart(2)
                On Error Resume Next
                pNames.Add(pFieldName, pFieldName)
                On Error GoTo Failure
            End If
        Next
        '
        pGeoFeatureLayer = pLayer
        pFeatLayer = pLayer
        pFeatureSelection = pFeatLayer
        pFeatureLayerDefinition = pFeatLayer
        pFeatureClass = pFeatLayer.FeatureClass
        pRend = pGeoFeatureLayer.Renderer
        ' For a bivariate renderer the main renderer's classes are used;
        ' MakeBivariateRendererLabels only calls here when that main renderer is unique value.
        If TypeOf pRend Is IBivariateRenderer Then
            pBMR = pRend
            pRend = pBMR.MainRenderer
        Else
            pRend = pGeoFeatureLayer.Renderer
        End If
        Dim pRC As IRendererClasses = pRend
        Dim pUV As IUniqueValueRenderer = pRend
        pDisplayTable = pFeatLayer
        If m_bIsJoinedTable Then
            pDisplayADOTable = pDisplayTable.DisplayTable
        Else
            pDisplayADOTable = pFeatureClass
        End If
        '
        'Spatial Query
        '
        pFieldValues = New Collection
        ' Upper loop bound: the last class index, including the all-other-values class when the
        ' default symbol is on.
        iClassCount = pRC.ClassCount - 1
        sLabelPart = ""
        For i = 0 To iClassCount
            '
            'keep a record of native value type for match
            '
            If pUV.UseDefaultSymbol = True Then
                If i < pRC.ClassCount - 1 Then
                    pValue = pUV.Value(CInt(i))
                Else
                    pValue = "$$ALLOTHERVALUES"
                End If
            Else
                pValue = pUV.Value(CInt(i))
            End If
            pQF = New QueryFilter
            pString = pFeatureLayerDefinition.DefinitionExpression
            ' With a join the filter is written here, quoting the field with the joined
            ' delimiters. Each value clause is collected in sLabelPart, and the all-other-values
            ' class, always last, negates their union: values A and B give NOT ( (F = 'A') OR (F =
            ' 'B') ), with the leading OR cut off.
            If m_bIsJoinedTable Then
                If pValue = "$$ALLOTHERVALUES" Then
                    sLabelPart = Right(sLabelPart, Len(sLabelPart) - 2)
                    sLabelPart = "NOT (" & sLabelPart & ")"
                    sTempFilter = sLabelPart
                Else
                    pClassFieldName = pUV.Field(0)
                    pFieldIndex = pDisplayADOTable.FindField(pClassFieldName)
                    pField = pDisplayADOTable.Fields.Field(CInt(pFieldIndex))
                    If pField.Type = esriFieldType.esriFieldTypeString Then
                        ' Single quotes in string values are doubled, so it's becomes 'it''s' in
                        ' the SQL literal; other types are written bare.
                        sTempFilter = m_sJoinedFieldDelimiterLeft & pUV.Field(0) & m_sJoinedFieldDelimiterRight & " = '" & Replace(pUV.Value(CInt(i)), "'", "''") & "'"
                    Else
                        sTempFilter = m_sJoinedFieldDelimiterLeft & pUV.Field(0) & m_sJoinedFieldDelimiterRight & " = " & pUV.Value(CInt(i))
                    End If
                    sLabelPart = sLabelPart & "OR (" & sTempFilter & ") "
                End If
            Else
                ' Without a join the renderer supplies the class's where clause for the table.
                sTempFilter = pRC.WhereClause(CInt(i), pDisplayADOTable)
            End If
            ' The definition expression, if any, is ANDed in front: "( POP > 0) AND <class
            ' filter>".
            If pString = "" Then
                pString = sTempFilter
            Else
                pString = "( " & pString & ") AND " & sTempFilter
            End If

            pQF.WhereClause = pString
            ' Row selection follows the same rules as in MakeSimpleRendererLabel, but each query
            ' carries the class filter as its where clause.
            If m_pSpatialQueryGeometry Is Nothing Then
                If Not pFeatureLayerDefinition.DefinitionSelectionSet Is Nothing Then
                    If pApplySelectionSet And pFeatureSelection.SelectionSet.Count > 0 Then
                        pSelectSet = pFeatureSelection.SelectionSet
                    Else
                        pSelectSet = pFeatureLayerDefinition.DefinitionSelectionSet
                    End If
                    pSelectSet.Search(pQF, False, pCur)
                Else
                    If pApplySelectionSet And pFeatureSelection.SelectionSet.Count > 0 Then
                        pSelectSet = pFeatureSelection.SelectionSet
                        pSelectSet.Search(pQF, False, pCur)
                    Else
                        pCur = pDisplayADOTable.Search(pQF, False)
                    End If
                End If
                pSet = CursorToSet_TableRow(pCur)
            Else
                Dim bDoPolygonSpatialQuery As Boolean = False
                If Not pFeatureLayerDefinition.DefinitionSelectionSet Is Nothing Then bDoPolygonSpatialQuery = True
                If pApplySelectionSet And pFeatureSelection.SelectionSet.Count > 0 Then bDoPolygonSpatialQuery = True
                If bDoPolygonSpatialQuery Then
                    If m_lExtentOption = 1 Or m_lExtentOption = 3 Then
                        pCur = SpatialQuerySelectionSet(pFeatLayer, m_pSpatialQueryGeometry, esriSpatialRelEnum.esriSpatialRelContains, pString)
                    Else
                        pCur = SpatialQuerySelectionSet(pFeatLayer, m_pSpatialQueryGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, pString)
                    End If
                    pSet = CursorToSet_TableRow(pCur)
                Else
                    If m_lExtentOption = 1 Or m_lExtentOption = 3 Then
                        pFeatCur = SpatialQuery(pFeatLayer, m_pSpatialQueryGeometry, esriSpatialRelEnum.esriSpatialRelContains, pString)
                    Else
                        pFeatCur = SpatialQuery(pFeatLayer, m_pSpatialQueryGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, pString)
                    End If
                    pSet = CursorToSet_Features(pFeatCur, pDisplayTable)
                End If
            End If

            '
            'Get Field Statistics for value
            '
            pStats = GenerateFieldStatistics(pSet, pNames, pDisplayADOTable)
            ' A Skipped flag is stored with the statistics so the second pass can tell empty
            ' classes apart.
            If pStats Is Nothing Then
                pStats = New Collection
                pStats.Add(True, "Skipped")
            Else
                pStats.Add(False, "Skipped")
            End If

            ' Keyed by class index: Collection keys ignore case, and values such as "a" and "A"
            ' are two classes.
            pFieldValues.Add(pStats, CStr(i))
        Next

        ' Second pass: the class value is rebuilt the same way so skipped classes can use it as
        ' their label.
        pLabels = New Collection
        For i = 0 To iClassCount
            If pUV.UseDefaultSymbol = True Then
                If i < pRC.ClassCount - 1 Then
                    pValue = pUV.Value(CInt(i))
                Else
                    pValue = "$$ALLOTHERVALUES"
                End If
            Else
                pValue = pUV.Value(CInt(i))
            End If
            '
            '
            pStats = pFieldValues.Item(CStr(i))
            ' An empty class keeps a placeholder label equal to its value, so pLabels still lines
            ' up with the class indexes SetLabels expects.
            If pStats.Item("Skipped") Then
                pLabels.Add(pValue)
                pSkipped = True
            Else
                'build label for value
                pLabelPart = ""
                For Each pPart In pPartsList
                    pOperator = pPart(1)
                    pFieldName = pPart(2)
                    If pOperator = "Field" Then
                        pItems = New Collection
                        pStatisticRead = False
                        pItem = pPart(3)
                        For Each pFieldItem In pItem
                            If pStatisticRead Then
                                pFieldModifier = pFieldItem(1)
                                pParameter1 = pFieldItem(2)
                                pParameter2 = pFieldItem(3)
                                pFieldValue = ModifyValue(pFieldValue, pFieldModifier, pParameter1, pParameter2)
                                pStatisticRead = True
                            Else
                                pItems = pStats.Item(pFieldName)
                                pFieldModifier = pFieldItem(1)
                                pFieldValue = pItems.Item(pFieldModifier)
                                pStatisticRead = True
                            End If
                        Next
                        pLabelPart = pLabelPart & pFieldValue
                    Else
                        If pOperator = "LEGEND" Then
                            pHold = pPart(2)
                            ' VALUE inserts the class value, or the text <all other values> for
                            ' the default class; LABEL inserts the renderer's current class label.
                            If pHold = "VALUE" Then
                                If pUV.UseDefaultSymbol Then
                                    If i < pRC.ClassCount - 1 Then
                                        pLabelPart = pLabelPart & pUV.Value(CInt(i))
                                    Else
                                        pLabelPart = pLabelPart & "<all other values>"
                                    End If
                                Else
                                    pLabelPart = pLabelPart & pUV.Value(CInt(i))
                                End If
                            Else
                                pLabelPart = pLabelPart & pRC.Class(CInt(i))
                            End If
                        Else
                            pHold = pPart(2)
                            pLabelPart = pLabelPart & pHold
                        End If
                    End If
                Next
                ' Same finishing as the simple label: line-break tokens become CR LF, then
                ' optional wrapping.
                pLabelPart = Replace(pLabelPart, "$$NEWLINE", vbCrLf)
                If m_pWrapIfLongerThan > 0 Then pLabelPart = WrapText(pLabelPart, m_pWrapIfLongerThan)
                pLabels.Add(pLabelPart)
            End If
        Next
        Return True
Failure:
        pMsg = Err.Description
        If pMsg = "" Then pMsg = "Unknown Error in MakeUniqueRendererLabels!"
        pStatus = False
        Return pStatus
    End Function

    ''' <summary>
    ''' Builds one label per class break. Class i covers values above break i-1 up to and including
    ''' break i, and the first class everything up to break 0; each range is queried, its statistics
    ''' stored under the break value, and labels assembled in break order like the unique value
    ''' routine.
    ''' </summary>
    Private Function MakeClassBreaksRendererLabels(ByRef pLayer As ILayer) As Boolean

        On Error GoTo Failure
        Dim pValue
        Dim pStatisticRead As Boolean
        Dim pPart As Collection
        Dim pItem As Collection
        Dim pFieldItem As Collection
        Dim pItems As Collection
        Dim pCur As ICursor
        Dim pFeatureClass As IFeatureClass
        Dim pFeatCur As IFeatureCursor
        Dim pFeatLayer As IFeatureLayer
        Dim pFeatureLayerDefinition As IFeatureLayerDefinition
        Dim pFeatureSelection As IFeatureSelection
        Dim pQF As IQueryFilter
        Dim pStats As Collection
        Dim pNames As New Collection
        Dim i
        Dim pFieldName As String
        Dim pOperator As String
        Dim pFieldModifier As String
        Dim pParameter1
        Dim pParameter2
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pDisplayTable As IDisplayTable
        Dim pSelectSet As ISelectionSet
        Dim pFieldValue
        Dim pDisplayADOTable As ITable
        Dim pBMR As IBivariateRenderer
        Dim pRend As IFeatureRenderer
        Dim pString As String
        Dim pFieldValues As Collection
        Dim pLabelPart As String
        Dim pHold As String
        Dim pSet As ArrayList
        Dim sTempFilter As String
        '
        For Each pPart In pPartsList
            pOperator = pPart(1)
            If pOperator = "Field" Then
                pFieldName = pPart(2)
                On Error Resume Next
                pNames.Add(pFieldName, pFieldName)
                On Error GoTo Failure
            End If
        Next
        '
        pGeoFeatureLayer = pLayer
        pFeatLayer = pLayer
        pFeatureSelection = pFeatLayer
        pFeatureLayerDefinition = pFeatLayer
        pFeatureClass = pFeatLayer.FeatureClass
        pDisplayTable = pFeatLayer
        ' The table is chosen by testing the display table directly, which gives the same result
        ' as the m_bIsJoinedTable flag VerifyExpression set for this layer.
        If TypeOf pDisplayTable.DisplayTable Is IRelQueryTable Then
            pDisplayADOTable = pDisplayTable.DisplayTable
        Else
            pDisplayADOTable = pFeatureClass
        End If
        pRend = pGeoFeatureLayer.Renderer
        If TypeOf pRend Is IBivariateRenderer Then
            pBMR = pRend
            pRend = pBMR.MainRenderer
        Else
            pRend = pGeoFeatureLayer.Renderer
        End If
        Dim pRC As IRendererClasses = pRend
        Dim pCB As IClassBreaksRenderer = pRend
        '
        'Spatial Query
        '
        pFieldValues = New Collection

        'one query per class break; the statistics are stored by break value
        Dim pMin
        For i = 0 To pCB.BreakCount - 1
            pValue = pCB.Break(CInt(i))
            pMin = pCB.MinimumBreak
            pQF = New QueryFilter
            pString = pFeatureLayerDefinition.DefinitionExpression
            If m_bIsJoinedTable Then
                ' Example: breaks 10, 20 and 30 on POP in a shapefile give ( "POP" <= 10 ), (
                ' "POP" > 10 AND "POP" <= 20 ) and ( "POP" > 20 AND "POP" <= 30 ).
                If i = 0 Then
                    sTempFilter = "( " & m_sJoinedFieldDelimiterLeft & pCB.Field & m_sJoinedFieldDelimiterRight & " <= " & pCB.Break(CInt(i)) & " )"
                Else
                    sTempFilter = "( " & m_sJoinedFieldDelimiterLeft & pCB.Field & m_sJoinedFieldDelimiterRight & " > " & pCB.Break(CInt(i - 1)) & " AND " & m_sJoinedFieldDelimiterLeft & pCB.Field & m_sJoinedFieldDelimiterRight & " <= " & pCB.Break(CInt(i)) & " )"
                End If
            Else
                If i = 0 Then
                    sTempFilter = "( " & m_sFieldDelimiterLeft & pCB.Field & m_sFieldDelimiterRight & " <= " & pCB.Break(CInt(i)) & " )"
                Else
                    sTempFilter = "( " & m_sFieldDelimiterLeft & pCB.Field & m_sFieldDelimiterRight & " > " & pCB.Break(CInt(i - 1)) & " AND " & m_sFieldDelimiterLeft & pCB.Field & m_sFieldDelimiterRight & " <= " & pCB.Break(CInt(i)) & " )"
                End If
            End If

            ' Unlike the unique value routine, the class filter is also wrapped in parentheses
            ' when joined with the definition expression.
            If pString = "" Then
                pString = sTempFilter
            Else
                pString = "( " & pString & ") AND ( " & sTempFilter & " )"
            End If

            pQF.WhereClause = pString
            ' Without a geometry, rows come from the definition selection set, the current
            ' selection or the whole table, by the same rules as the other routines.
            If m_pSpatialQueryGeometry Is Nothing Then
                '
                'just do a straight query
                '
                If Not pFeatureLayerDefinition.DefinitionSelectionSet Is Nothing Then
                    If pApplySelectionSet And pFeatureSelection.SelectionSet.Count > 0 Then
                        pSelectSet = pFeatureSelection.SelectionSet
                    Else
                        pSelectSet = pFeatureLayerDefinition.DefinitionSelectionSet
                    End If
                    pSelectSet.Search(pQF, False, pCur)
                Else
                    If pApplySelectionSet And pFeatureSelection.SelectionSet.Count > 0 Then
                        pSelectSet = pFeatureSelection.SelectionSet
                        pSelectSet.Search(pQF, False, pCur)
                    Else
                        pCur = pDisplayADOTable.Search(pQF, False)
                    End If
                End If
                pSet = CursorToSet_TableRow(pCur)
            Else
                'need to do a spatial query
                If m_lExtentOption = 1 Or m_lExtentOption = 3 Then
                    ' With a geometry this routine always queries the feature class spatially,
                    ' without the selection-set variant the other routines use, and maps the
                    ' features to display-table rows.
                    pFeatCur = SpatialQuery(pFeatLayer, m_pSpatialQueryGeometry, esriSpatialRelEnum.esriSpatialRelContains, pString)
                Else
                    pFeatCur = SpatialQuery(pFeatLayer, m_pSpatialQueryGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, pString)
                End If
                pSet = CursorToSet_Features(pFeatCur, pDisplayTable)
            End If

            '
            'Get Field Statistics
            '
            pStats = GenerateFieldStatistics(pSet, pNames, pDisplayADOTable)
            If pStats Is Nothing Then
                pStats = New Collection
                pStats.Add(True, "Skipped")
            Else
                pStats.Add(False, "Skipped")
            End If

            ' Statistics are keyed by the break value turned into a string; two equal break values
            ' would make the second Add raise and the routine fail.
            pFieldValues.Add(pStats, pValue)
        Next

        'we return here to compile our labels and put in collection
        '
        pLabels = New Collection
        For i = 0 To pCB.BreakCount - 1
            pValue = pCB.Break(CInt(i))
            '
            pStats = pFieldValues.Item(CStr(pValue))
            If pStats.Item("Skipped") Then
                pLabels.Add(pValue)
                pSkipped = True
            Else
                'build label for value
                pLabelPart = ""
                For Each pPart In pPartsList
                    pOperator = pPart(1)
                    pFieldName = pPart(2)
                    If pOperator = "Field" Then
                        pItems = New Collection
                        pStatisticRead = False
                        pItem = pPart(3)
                        For Each pFieldItem In pItem
                            If pStatisticRead Then
                                pFieldModifier = pFieldItem(1)
                                pParameter1 = pFieldItem(2)
                                pParameter2 = pFieldItem(3)
                                pFieldValue = ModifyValue(pFieldValue, pFieldModifier, pParameter1, pParameter2)
                                pStatisticRead = True
                            Else
                                pItems = pStats.Item(pFieldName)
                                pFieldModifier = pFieldItem(1)
                                pFieldValue = pItems.Item(pFieldModifier)
                                pStatisticRead = True
                            End If
                        Next
                        pLabelPart = pLabelPart & pFieldValue
                    Else
                        If pOperator = "LEGEND" Then
                            pHold = pPart(2)
                            If pHold = "VALUE" Then
                                ' VALUE inserts the upper break value; LABEL inserts the break's
                                ' current label.
                                pLabelPart = pLabelPart & pCB.Break(CInt(i))
                            Else
                                pLabelPart = pLabelPart & pCB.Label(CInt(i))
                            End If
                        Else
                            pHold = pPart(2)
                            pLabelPart = pLabelPart & pHold
                        End If
                    End If
                Next
                pLabelPart = Replace(pLabelPart, "$$NEWLINE", vbCrLf)
                If m_pWrapIfLongerThan > 0 Then pLabelPart = WrapText(pLabelPart, m_pWrapIfLongerThan)
                pLabels.Add(pLabelPart)
            End If
        Next
        Return True
Failure:
        pMsg = Err.Description
        If pMsg = "" Then pMsg = "Unknown Error in MakeClassBreaksRendererLabels!"
        pStatus = False
        Return pStatus
    End Function
    ''' <summary>
    ''' Dispatches on the main renderer of a bivariate renderer; only unique value and class breaks
    ''' main renderers are supported, and the chosen routine reads the main renderer itself.
    ''' </summary>
    Private Function MakeBivariateRendererLabels(ByRef pLayer As ILayer) As Boolean
        On Error GoTo Failure
        Dim pBMR As IBivariateRenderer
        Dim pFC As IFeatureClass
        Dim pLayer2 As IFeatureLayer
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pFLD As IFeatureLayerDefinition
        Dim pRend As IFeatureRenderer
        Dim pTable As ITable

        pGeoFeatureLayer = pLayer
        pLayer2 = pLayer
        pFLD = pLayer2
        pFC = pLayer2.FeatureClass
        pTable = pFC
        pRend = pGeoFeatureLayer.Renderer
        pBMR = pRend
        pRend = pBMR.MainRenderer

        If TypeOf pRend Is IUniqueValueRenderer Then
            pStatus = MakeUniqueRendererLabels(pLayer)
            If pStatus = False Then GoTo Failure
        ElseIf TypeOf pRend Is IClassBreaksRenderer Then
            pStatus = MakeClassBreaksRendererLabels(pLayer)
            If pStatus = False Then GoTo Failure
        Else
            ' Unsupported main renderer: the message is set and False returned without raising.
            pMsg = "Unsupported primary symbol renderer type on Multi-Attribute Renderer!"
            pStatus = False
            Return False
        End If
        Return True
Failure:
        pMsg = Err.Description
        If pMsg = "" Then pMsg = "Unknown Error in MakeBivariateRendererLabels!"
        pStatus = False
        Return pStatus
    End Function
#End Region

#Region "Initialize Functions"
    ''' <summary>
    ''' Defaults: definition query on, selection set off, no pop-ups, all-other-values label
    ''' updated, no wrapping, no search geometry, and double-quote field delimiters until
    ''' VerifyExpression sets them from the data source.
    ''' </summary>
    Sub New()
        MyBase.New()
        pPartsList = New Collection
        pLabels = New Collection
        pOriginalLabels = New Collection
        pMsg = ""
        pStatus = True
        pSkipped = False
        pSampleLabel = ""
        pApplyDefinitionQuery = True
        pApplySelectionSet = False
        pPopupResults = False
        pUpdateAllOtherValues = True
        m_bConsiderExtent = False
        m_lExtentOption = 0
        m_bAutoRefreshLegend = False
        m_bIsJoinedTable = False
        m_bHasJoinedFields = False
        m_sDSName = ""
        m_sDSCategory = ""
        m_sFieldDelimiterLeft = Chr(34)
        m_sFieldDelimiterRight = Chr(34)
        m_pWrapIfLongerThan = 0
        m_pSpatialQueryGeometry = Nothing
    End Sub
#End Region

#Region "Parse Wrap Text"
    ''' <summary>
    ''' The label routines call this only with a positive width. Line length is the text built so
    ''' far minus lSpacesIn, an offset taken from the input position where the current line began,
    ''' so earlier lines do not count. Example: "ab cd ef" at width 4 becomes "ab", "cd" and "ef" on
    ''' three lines.
    ''' </summary>
    Private Function WrapText(ByRef sExpression As String, ByRef iWrapWidth As Short) As String
        'This function checks the length of the input string
        '   and transforms the string based upon the user-
        '   specified width by adding carriage returns after
        '   each word.  If the first character of the string
        '   already exceeds the width, or an error occurs,
        '   the function returns the original string.
        On Error GoTo Abort
        Dim lPosOfLastSpace
        Dim lCurChar
        Dim lEndPosOfThisLine
        Dim bInsertCR As Boolean
        Dim bLastWasSpace As Boolean
        Dim bNewLine As Boolean
        Dim sCurChar As String
        Dim sTempLabel As String
        Dim lCurLineLength As Short
        Dim sHoldTempLabel As String
        Dim lSpacesIn

        ' A non-positive width returns the text unchanged through Abort.
        If iWrapWidth <= 0 Then GoTo Abort

        ' sExpression is ByRef, so the caller's string also gets its $$NEWLINE tokens replaced.
        sExpression = Replace(sExpression, "$$NEWLINE", vbCrLf)

        ' Text no longer than the width is returned as is, without scanning.
        lCurLineLength = Len(sExpression)
        If lCurLineLength > iWrapWidth Then
            lEndPosOfThisLine = Len(sExpression)
            sTempLabel = ""

            'Check to see if a carriage return should be inserted at each
            '   iteration of the loop
            bNewLine = True
            bInsertCR = True
            bLastWasSpace = False
            lSpacesIn = 0
            lCurChar = 1
            Do While lCurChar <= lEndPosOfThisLine
                sCurChar = Mid(sExpression, lCurChar, 1)
                'Reset at the start of a new line
                If sCurChar = vbCrLf Then
                    bInsertCR = True
                    sCurChar = " "
                End If

                ' bInsertCR is True at the start and right after an inserted break, so leading
                ' spaces on a new line are dropped.
                If bInsertCR And StrComp(sCurChar, " ", CompareMethod.Text) = 0 Then
                    'Skip spaces at the start of a line
                Else
                    'Track the characters written since the last space
                    If StrComp(sCurChar, " ", CompareMethod.Text) = 0 Then
                        ' lPosOfLastSpace counts the characters written since the most recent
                        ' space; it is how far back a word break must reach.
                        lPosOfLastSpace = 0
                        bLastWasSpace = True
                    Else
                        If bLastWasSpace Then
                            lPosOfLastSpace = lPosOfLastSpace + 1
                        End If
                    End If

                    'Add the current character to a temporary
                    '   string and check the length against the
                    '   user-specified wrap width.
                    sHoldTempLabel = sTempLabel & sCurChar
                    lCurLineLength = Len(sHoldTempLabel)
                    ' Overflow: the effective line length exceeds the width once this character is
                    ' added.
                    If lCurLineLength - lSpacesIn > iWrapWidth Then
                        If bNewLine Then GoTo Abort

                        ' A space at the overflow point is replaced by the line break.
                        If StrComp(sCurChar, " ", CompareMethod.Text) = 0 Then
                            'Insert the carriage return
                            sTempLabel = sTempLabel & vbCrLf
                            bInsertCR = True
                            bLastWasSpace = False
                            lPosOfLastSpace = 0
                            lSpacesIn = lCurChar - 1
                        Else
                            ' In "ab cd ef" at width 4, reaching "d" gives "ab cd" of length 5;
                            ' the last space is two characters back, so the text becomes "ab", a
                            ' break, then "cd", and the space is dropped.
                            If bLastWasSpace = True Then
                                'Break the line at the last space
                                sTempLabel = Left(sTempLabel, Len(sTempLabel) - lPosOfLastSpace) & vbCrLf & Right(sTempLabel, lPosOfLastSpace - 1) & sCurChar
                                bInsertCR = False
                                bLastWasSpace = False
                                lSpacesIn = lCurChar - lPosOfLastSpace
                                lPosOfLastSpace = 0
                            Else
                                'Hyphenate the word
                                sTempLabel = Left(sTempLabel, Len(sTempLabel) - 1) & "-" & vbCrLf & Right(sTempLabel, 1) & sCurChar
                                ' With no space on the line the word is split: the last written
                                ' character moves to the new line after a hyphen.
                                bInsertCR = False
                                bLastWasSpace = False
                                lPosOfLastSpace = 0
                                lSpacesIn = lCurChar - 1
                            End If
                        End If
                    Else
                        'If the current line length is less than
                        '   the user-specified wrap width, set
                        '   bInsertCR to False indicating that
                        '   a carriage return is not allowed
                        sTempLabel = sTempLabel & sCurChar
                        bInsertCR = False
                    End If
                End If
                lCurChar = lCurChar + 1
                bNewLine = False
                If lCurChar <= 0 Then GoTo Abort
            Loop
        Else
            sTempLabel = sExpression
        End If
        WrapText = sTempLabel

        Exit Function
Abort:
        ' Any runtime error, or a first character that already overflows, returns sExpression,
        ' which by then may already have its $$NEWLINE tokens replaced.
        WrapText = sExpression
    End Function


#End Region

#Region "Generic Subroutines and Functions"
    ''' <summary>
    ''' Copies tool settings saved on the layer into this instance: in each property-set extension,
    ''' present keys set the row-source choice, extent handling, auto-refresh, wrap length and
    ''' all-other-values option, so later extensions overwrite earlier ones. On Error Resume Next
    ''' means a failing read leaves that setting unchanged and continues.
    ''' </summary>
    Private Sub GetLayerSavedToolOptions(ByRef pLayer As ILayer)
        Dim pPropSet As IPropertySet
        Dim pSaved As Boolean = False
        On Error Resume Next
        Dim pLEs As ILayerExtensions = pLayer
        Dim bWrap As Boolean = False
        Dim pUnk As stdole.IUnknown
        Dim lEx
        If Not pLEs Is Nothing Then
            For lEx = 0 To pLEs.ExtensionCount - 1
                pUnk = pLEs.Extension(lEx)
                If TypeOf pUnk Is IPropertySet Then
                    pPropSet = pUnk
                    Dim sTemp As String
                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelExpression", True) Then sTemp = pPropSet.GetProperty("SelriNexLegendLabelExpression")
                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelRecordsetOption", True) Then
                        sTemp = pPropSet.GetProperty("SelriNexLegendLabelRecordsetOption")
                        ' The recordset option maps DEFINITIONQUERY to definition query only,
                        ' SELECTIONSET to selection set only, and any other text to neither;
                        ' comparisons ignore case.
                        If sTemp = "DEFINITIONQUERY" Then
                            pApplyDefinitionQuery = True
                            pApplySelectionSet = False
                        ElseIf sTemp = "SELECTIONSET" Then
                            pApplyDefinitionQuery = False
                            pApplySelectionSet = True
                        Else
                            pApplyDefinitionQuery = False
                            pApplySelectionSet = False
                        End If
                    End If
                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelConsiderExtent", True) Then m_bConsiderExtent = pPropSet.GetProperty("SelriNexLegendLabelConsiderExtent")
                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelExtentOption", True) Then m_lExtentOption = pPropSet.GetProperty("SelriNexLegendLabelExtentOption")
                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelDoNotAutoRefresh", True) Then
                        ' The stored flag is negative, so auto-refresh is its inverse.
                        Dim boolDoNotAutoRefresh As Boolean = pPropSet.GetProperty("SelriNexLegendLabelDoNotAutoRefresh")
                        m_bAutoRefreshLegend = Not boolDoNotAutoRefresh
                    End If
                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelWrapLabelOption", True) Then bWrap = pPropSet.GetProperty("SelriNexLegendLabelWrapLabelOption")
                    Dim pWrapLength As Double
                    ' The wrap length is applied only when its key exists, and becomes 0, no
                    ' wrapping, when the wrap option read before it is off. The value is stored
                    ' into a Short, so it is rounded on conversion.
                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelWrapLebelLength", True) Then
                        If bWrap Then
                            pWrapLength = CDbl(pPropSet.GetProperty("SelriNexLegendLabelWrapLebelLength"))
                        Else
                            pWrapLength = 0
                        End If
                        m_pWrapIfLongerThan = pWrapLength
                    End If

                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelUpdateAllOtherValues", True) Then pUpdateAllOtherValues = pPropSet.GetProperty("SelriNexLegendLabelUpdateAllOtherValues")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the saved expression from the first property-set extension that has the key, or an
    ''' empty string.
    ''' </summary>
    Private Function GetLayerLabelExpression(ByRef pLayer As ILayer) As String
        Dim pPropSet As IPropertySet
        Dim pLabelExpression As String = ""
        Dim pSaved As Boolean = False
        On Error Resume Next
        Dim pLEs As ILayerExtensions = pLayer
        Dim pUnk As stdole.IUnknown
        Dim lEx
        If Not pLEs Is Nothing Then
            For lEx = 0 To pLEs.ExtensionCount - 1
                pUnk = pLEs.Extension(lEx)
                If TypeOf pUnk Is IPropertySet Then
                    pPropSet = pUnk
                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelExpression", True) Then
                        pLabelExpression = pPropSet.GetProperty("SelriNexLegendLabelExpression")
                        Exit For
                    End If
                End If
            Next
        End If
        Return pLabelExpression
    End Function

    ''' <summary>
    ''' Starts False and is set, inverted from DoNotAutoRefresh, in each property set whose
    ''' ConsiderExtent flag is on and which stores DoNotAutoRefresh.
    ''' </summary>
    Private Function CheckAutoRefreshStatus(ByRef pLayer As ILayer) As Boolean
        Dim pPropSet As IPropertySet
        Dim bAutoRefresh As Boolean = False
        On Error Resume Next
        Dim pLEs As ILayerExtensions = pLayer
        Dim pUnk As stdole.IUnknown
        Dim lEx
        If Not pLEs Is Nothing Then
            For lEx = 0 To pLEs.ExtensionCount - 1
                pUnk = pLEs.Extension(lEx)
                If ExistsInProperties(pPropSet, "SelriNexLegendLabelConsiderExtent", True) Then m_bConsiderExtent = pPropSet.GetProperty("SelriNexLegendLabelConsiderExtent")

                If TypeOf pUnk Is IPropertySet Then
                    pPropSet = pUnk
                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelConsiderExtent", True) Then
                        Dim bConsiderExtent As Boolean = False
                        bConsiderExtent = pPropSet.GetProperty("SelriNexLegendLabelConsiderExtent")
                        If bConsiderExtent Then
                            If ExistsInProperties(pPropSet, "SelriNexLegendLabelDoNotAutoRefresh", True) Then
                                Dim bDoNotAutoRefresh As Boolean = True
                                bDoNotAutoRefresh = pPropSet.GetProperty("SelriNexLegendLabelDoNotAutoRefresh")
                                bAutoRefresh = Not bDoNotAutoRefresh
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return bAutoRefresh
    End Function

    ''' <summary>
    ''' True when any property set stores an extent option above 1; combined with the contains rule
    ''' for options 1 and 3, option 3 means both.
    ''' </summary>
    Private Function CheckUseMapSeriesGeometryStatus(ByRef pLayer As ILayer) As Boolean
        Dim pPropSet As IPropertySet
        Dim bUsingMapSeries As Boolean = False
        Dim bReturn As Boolean = False
        On Error Resume Next
        Dim pLEs As ILayerExtensions = pLayer
        Dim pUnk As stdole.IUnknown
        Dim lEx
        If Not pLEs Is Nothing Then
            Dim lOption As Long
            For lEx = 0 To pLEs.ExtensionCount - 1
                pUnk = pLEs.Extension(lEx)
                If TypeOf pUnk Is IPropertySet Then
                    pPropSet = pUnk
                    If ExistsInProperties(pPropSet, "SelriNexLegendLabelExtentOption", True) Then
                        lOption = pPropSet.GetProperty("SelriNexLegendLabelExtentOption")
                        If lOption > 1 Then bReturn = True
                    End If
                End If
            Next
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Looks up pItem among the keys (AsKey True) or the values of a property set by linear scan;
    ''' comparison ignores case under Option Compare Text when both sides are strings.
    ''' </summary>
    Private Function ExistsInProperties(ByRef pPropertySet As IPropertySet, ByRef pItem As Object, ByRef AsKey As Boolean) As Boolean
        Dim iCount
        Dim pKeys As Object
        Dim pValues As Object
        Dim bFound As Boolean = False
        pPropertySet.GetAllProperties(pKeys, pValues)
        For iCount = 0 To pPropertySet.Count - 1
            If AsKey Then
                If pKeys(iCount) = pItem Then
                    bFound = True
                    Exit For
                End If
            Else
                If pValues(iCount) = pItem Then
                    bFound = True
                    Exit For
                End If
            End If
        Next
        Return bFound
    End Function
    ''' <summary>
    ''' Returns a feature cursor over the whole feature class, filtered by the search geometry on
    ''' its shape field, the given relation and the where clause. It ignores selections and joins;
    ''' callers map the features to display rows afterwards.
    ''' </summary>
    Private Function SpatialQuery(ByRef pFeatureLayer As IFeatureLayer, ByRef searchGeometry As IGeometry, ByRef spatialRelation As esriSpatialRelEnum, Optional ByRef whereClause As String = "") As IFeatureCursor

        Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
        Dim pFeatureLayerDefinition As IFeatureLayerDefinition
        Dim pFeatureSelection As IFeatureSelection
        Dim pQueryFilter As IQueryFilter
        Dim pSpatialFilter As ISpatialFilter

        pSpatialFilter = New SpatialFilter
        pSpatialFilter.Geometry = searchGeometry
        Dim sField As String
        sField = pFeatureClass.ShapeFieldName
        pSpatialFilter.GeometryField = sField
        pSpatialFilter.SpatialRel = spatialRelation
        pSpatialFilter.WhereClause = whereClause
        pQueryFilter = pSpatialFilter
        pFeatureLayerDefinition = pFeatureLayer
        pFeatureSelection = pFeatureLayer

        SpatialQuery = pFeatureClass.Search(pQueryFilter, False)

    End Function

    ''' <summary>
    ''' Same spatial filter, but searched within the definition selection set, or the current
    ''' selection when ApplySelectionSet is on and it is not empty. With neither available it
    ''' returns Nothing, which CursorToSet_TableRow turns into an empty row list.
    ''' </summary>
    Private Function SpatialQuerySelectionSet(ByRef pFeatureLayer As IFeatureLayer, ByRef searchGeometry As IGeometry, ByRef spatialRelation As esriSpatialRelEnum, Optional ByRef whereClause As String = "") As ICursor

        Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
        Dim pFeatureLayerDefinition As IFeatureLayerDefinition
        Dim pFeatureSelection As IFeatureSelection
        Dim pQueryFilter As IQueryFilter
        Dim pSelectSet As ISelectionSet
        Dim pSpatialFilter As ISpatialFilter

        pSpatialFilter = New SpatialFilter
        pSpatialFilter.Geometry = searchGeometry
        Dim sField As String
        sField = pFeatureClass.ShapeFieldName
        pSpatialFilter.GeometryField = sField
        pSpatialFilter.SpatialRel = spatialRelation
        pSpatialFilter.WhereClause = whereClause
        pQueryFilter = pSpatialFilter
        pFeatureLayerDefinition = pFeatureLayer
        pFeatureSelection = pFeatureLayer


        If Not pFeatureLayerDefinition.DefinitionSelectionSet Is Nothing Then
            If pApplySelectionSet And pFeatureSelection.SelectionSet.Count > 0 Then
                pSelectSet = pFeatureSelection.SelectionSet
            Else
                pSelectSet = pFeatureLayerDefinition.DefinitionSelectionSet
            End If
            pSelectSet.Search(pQueryFilter, False, SpatialQuerySelectionSet)
        Else
            If pApplySelectionSet = True And pFeatureSelection.SelectionSet.Count > 0 Then
                pSelectSet = pFeatureSelection.SelectionSet
                pSelectSet.Search(pQueryFilter, False, SpatialQuerySelectionSet)
            End If
        End If

    End Function

    ''' <summary>
    ''' Collects the features from the cursor as rows; for a joined layer each feature is exchanged
    ''' for the display-table row with the same object ID so joined fields can be read.
    ''' </summary>
    Private Function CursorToSet_Features(ByVal pFCursor As IFeatureCursor, ByVal pDisplayTable As IDisplayTable) As ArrayList
        Dim pArrayList As New ArrayList
        Dim pFeature As IFeature
        Dim pRow As IRow
        Dim pTable As ITable

        pFeature = pFCursor.NextFeature
        While Not pFeature Is Nothing
            If TypeOf pDisplayTable.DisplayTable Is IRelQueryTable Then
                pTable = pDisplayTable.DisplayTable
                pRow = pTable.GetRow(pFeature.OID)
            Else
                pRow = pFeature
            End If
            pArrayList.Add(pRow)
            pFeature = pFCursor.NextFeature
        End While
        Return pArrayList
    End Function

    ''' <summary>
    ''' Drains the cursor into a list; a Nothing cursor, as SpatialQuerySelectionSet can return,
    ''' gives an empty list.
    ''' </summary>
    Private Function CursorToSet_TableRow(ByVal pCursor As ICursor) As ArrayList
        Dim pRow As IRow
        Dim pArrayList As New ArrayList

        If Not pCursor Is Nothing Then
            pRow = pCursor.NextRow
            While Not pRow Is Nothing
                pArrayList.Add(pRow)
                pRow = pCursor.NextRow
            End While
        End If
        Return pArrayList
    End Function
    ''' <summary>
    ''' Returns one collection per field, keyed by statistic name: First, Last, Count, Maximum,
    ''' Average, Minimum, StdDev, Variance and Sum. Returns Nothing for an empty set.
    ''' </summary>
    Private Function GenerateFieldStatistics(ByRef pSet As ArrayList, ByRef pFieldSummaryList As Collection, ByVal pTable As ITable) As Collection

        ' Accumulates, per field in pFieldSummaryList, a BaseStatistics object for numeric values
        ' and a result collection, then fills the numeric results. Field names are looked up in
        ' pTable for every row. Errors are not handled here and reach the caller's handler.
        Dim pFieldSummary As String
        Dim i
        Dim bFirstRow As Boolean
        Dim pRow As IRow
        Dim pValueSummary As Collection
        Dim j
        Dim pStatisticsResults As IStatisticsResults
        Dim pValueType As String

        ' An empty set skips everything and the function returns Nothing, which the callers treat
        ' as a skipped class or an empty label.
        If pSet.Count <= 0 Then GoTo DoNotProcessAnyMore

        Dim pCounter As Long
        Dim pSourceField As Long
        Dim pFieldValue
        Dim pFieldType As String
        Dim pGenerateStats As IGenerateStatistics
        Dim pFieldStatistics As New Collection
        Dim pValueStatistics As New Collection

        ' bFirstRow is True only on the first row, which sets First. Every row then replaces Last.
        bFirstRow = True
        For i = 1 To pFieldSummaryList.Count

            pFieldSummary = pFieldSummaryList.Item(i)
            pGenerateStats = New BaseStatistics
            pGenerateStats.Reset(True)
            pGenerateStats.SimpleStats = True
            ' Sample False gives population figures: values 2, 4 and 6 yield mean 4, sum 12,
            ' variance 8 / 3 ≈ 2.667 and standard deviation ≈ 1.633.
            pGenerateStats.Sample = False
            pFieldStatistics.Add(pGenerateStats, pFieldSummary)
            pValueSummary = New Collection
            pValueStatistics.Add(pValueSummary, pFieldSummary)

        Next i
        pCounter = 0

        'ok. here are field totals
        For i = 0 To pSet.Count - 1
            pRow = pSet.Item(i)
            pCounter = pCounter + 1
            For j = 1 To pFieldSummaryList.Count
                pFieldSummary = pFieldSummaryList.Item(j)
                pGenerateStats = pFieldStatistics.Item(pFieldSummary)
                pValueSummary = pValueStatistics.Item(pFieldSummary)
                ' FindField is not checked for -1 here; VerifyExpression has already confirmed the
                ' names exist.
                pSourceField = pTable.FindField(pFieldSummary)

                '
                pFieldValue = pRow.Value(CInt(pSourceField))
                pFieldType = pTable.Fields.Field(CInt(pSourceField)).Type
                If bFirstRow Then
                    pValueSummary.Add(pFieldValue, "First")
                    pValueSummary.Add(pFieldValue, "Last")
                End If
                ' Last is removed and re-added for every row, so after the loop it holds the final
                ' row's value; on the first row this just repeats the value added above.
                pValueSummary.Remove("Last")
                pValueSummary.Add(pFieldValue, "Last")
                ' Only integer, float and object-ID values feed the numeric statistics; date and
                ' string fields keep First, Last and Count only.
                Select Case pFieldType
                    Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeOID
                        pGenerateStats.AddValue(pFieldValue)
                End Select
            Next j
            bFirstRow = False
        Next i
        For j = 1 To pFieldSummaryList.Count
            pFieldSummary = pFieldSummaryList.Item(j)
            pSourceField = pTable.FindField(pFieldSummary)
            pValueType = pTable.Fields.Field(CInt(pSourceField)).Type
            pGenerateStats = pFieldStatistics.Item(pFieldSummary)
            pValueSummary = pValueStatistics.Item(pFieldSummary)
            Select Case pValueType
                Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeOID
                    pStatisticsResults = pGenerateStats
                    pValueSummary.Add(pStatisticsResults.Maximum, "Maximum")
                    pValueSummary.Add(pStatisticsResults.Mean, "Average")
                    pValueSummary.Add(pStatisticsResults.Minimum, "Minimum")
                    pValueSummary.Add(pStatisticsResults.StandardDeviation, "StdDev")
                    ' Variance is derived as the square of the population standard deviation.
                    pValueSummary.Add(pStatisticsResults.StandardDeviation ^ 2, "Variance")
                    pValueSummary.Add(pStatisticsResults.Sum, "Sum")
                ' Non-numeric fields get 0 for each numeric statistic, so VerifyExpression's type
                ' rule is what keeps such zeros out of labels.
                Case Else
                    pValueSummary.Add(0, "Maximum")
                    pValueSummary.Add(0, "Average")
                    pValueSummary.Add(0, "Minimum")
                    pValueSummary.Add(0, "StdDev")
                    pValueSummary.Add(0, "Variance")
                    pValueSummary.Add(0, "Sum")
            End Select
            ' Count is the number of rows in the set, the same for every field.
            pValueSummary.Add(pCounter, "Count")
        Next j

        GenerateFieldStatistics = pValueStatistics
        pRow = Nothing
        ' pSet is ByRef, so this also sets the caller's list variable to Nothing; the callers
        ' assign a new list before each use.
        pSet = Nothing
        pFieldStatistics = Nothing
        pValueStatistics = Nothing
        pValueSummary = Nothing
        System.GC.Collect()
DoNotProcessAnyMore:

    End Function

    ''' <summary>
    ''' Finds the first property-set extension with a non-empty saved expression and removes that
    ''' whole extension from the layer. Errors, such as a missing key, are passed over by On Error
    ''' Resume Next.
    ''' </summary>
    Private Sub DeleteLegendSymbolProperties(ByRef pLayer As ILayer)
        Dim pPropSet As IPropertySet
        Dim pSaved As Boolean = False
        Dim bFound As Boolean = False
        On Error Resume Next
        Dim pLEs As ILayerExtensions = pLayer
        Dim pUnk As stdole.IUnknown
        Dim lEx
        Dim sTemp As String = ""
        If Not pLEs Is Nothing Then
            For lEx = 0 To pLEs.ExtensionCount - 1
                bFound = False
                pUnk = pLEs.Extension(lEx)
                If TypeOf pUnk Is IPropertySet Then
                    bFound = True
                    pPropSet = pUnk
                    sTemp = pPropSet.GetProperty("SelriNexLegendLabelExpression")
                    If Len(sTemp) > 0 Then
                        pSaved = True
                        Exit For
                    End If
                End If
            Next
            If pSaved Then
                ' Exit For leaves lEx at the matching index, which is the extension removed.
                pLEs.RemoveExtension(lEx)
            End If
        End If

    End Sub
#End Region

End Class
