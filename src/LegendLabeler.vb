Option Compare Text
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Gives ArcMap the command that opens the FrmLegendLabeler dialog for the feature layer selected
''' in the table of contents. OnClick first checks that the selection is a geo feature layer whose
''' renderer is simple, unique value, class breaks or bivariate. It then fills the dialog's field
''' list from the layer's display table, sets the apply options according to the layer's feature
''' selection, and seeds the expression box with what LoadExpressionFromLayer finds stored on the
''' layer's extensions. Whether the command is available depends on Common_Functions.LicenseLevel
''' reaching FENDEVEXAdvanced. COM registration also creates the per-user options key, but only when
''' that key does not yet exist.
''' </summary>
<ComClass(LegendLabeler.ClassId, LegendLabeler.InterfaceId, LegendLabeler.EventsId), ProgId("DrasaRa.LegendLabeler")> _
    Public NotInheritable Class LegendLabeler
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Besides the category entry, registration seeds the options key under the CurrentUser hive of
    ''' whoever runs the registration.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
        CreateToolOptionsKey()
    End Sub
    ''' <summary>
    ''' Unregistration removes only the category entry and leaves the options key under CurrentUser
    ''' in place.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escapes, so the key holds the lowercase GUID inside a single pair
        ' of braces.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Creates the per-user tool options key that the dialog reads and writes, when it is missing,
    ''' holding the dialog's initial option states.
    ''' </summary>
    Private Shared Sub CreateToolOptionsKey()
        Dim regKey As Microsoft.Win32.RegistryKey
        ' Opening the key read-only serves only as an existence test. If the key exists the sub
        ' exits, so options the user has already saved are kept and not reset to these defaults.
        regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SelriNex\LegendSymbolLabeler", False)
        If Not regKey Is Nothing Then Exit Sub
        regKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\SelriNex\LegendSymbolLabeler")
        ' Every option is stored as a string: the flags as TRUE or FALSE and the wrap length as
        ' the text 50. Readers therefore have to parse them.
        regKey.SetValue("Show Auto Refresh Message", "FALSE")
        regKey.SetValue("Show Skipped Items Message", "FALSE")
        regKey.SetValue("Wrap Labels", "TRUE")
        regKey.SetValue("Wrap Length", "50")
        regKey.SetValue("Show Introduction Tab", "TRUE")
        regKey.Close()
    End Sub
#End Region

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs fix the COM identity named in the ComClass attribute. Changing them registers a
    ''' different class.
    ''' </summary>
    Public Const ClassId As String = "6B618D16-3553-42AE-91BB-77474FF4372E"
    Public Const InterfaceId As String = "9077D909-1AD2-4483-BC0D-296426756DD9"
    Public Const EventsId As String = "0F8B4322-172D-4E73-B46B-A3CB89296AF0"

#End Region

    Private m_application As IApplication

    Public Sub New()
        MyBase.New()
        m_category = "SelriNex Tools"
        m_caption = "Legend Symbol Labeler..."
        m_message = "Allows legend symbol labels for selected layer to be defined by an expression."
        m_toolTip = "Legend Symbol Labeler"
        m_name = "SelriNex_LegendLabeler"

        Try
            Dim bitmapResourceName As String = "LegendLabeler.bmp"
            ' The name is looked up as an embedded resource next to this type. A missing resource
            ' is only traced, and the command then has no image.
            m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
        Catch e As System.Exception
            Trace.WriteLine(e.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                Dim blnOK As Boolean = False

                ' The command is enabled only inside ArcMap and only when the returned level is at
                ' least FENDEVEXAdvanced. Any lower level disables it.
                If Common_Functions.LicenseLevel(blnOK) < FENDEVEXLicense.FENDEVEXAdvanced Then
                    m_enabled = False
                Else
                    m_enabled = True
                End If
            Else
                m_enabled = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Checks the license again on every query and does not consult m_enabled or the ArcMap test
    ''' made in OnCreate.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim blnOK As Boolean = False

            If Common_Functions.LicenseLevel(blnOK) < FENDEVEXLicense.FENDEVEXAdvanced Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Overrides Sub OnClick()
        Try
            Dim pGeoFeatureLayer As IGeoFeatureLayer
            Dim pFeatureLayer As IFeatureLayer
            Dim pLayerDefinition As IFeatureLayerDefinition
            Dim pFeatureSelection As IFeatureSelection
            Dim pFeatureClass As IFeatureClass
            Dim pFeatureRenderer As IFeatureRenderer
            Dim pTable As ITable
            Dim pUniqueValueRenderer As IUniqueValueRenderer
            Dim pBivariateRenderer As IBivariateRenderer
            Dim pRenderClassesToAlter As IRendererClasses
            Dim strExpression As String = ""

            Dim oLegendLabelerDialog As FrmLegendLabeler

            Dim pDisplayTable As IDisplayTable
            Dim bAllowApplyDefinitionQuery As Boolean
            Dim bRendererIsValid As Boolean

            Dim intNumFields As Short
            Dim i As Short
            Dim strFieldName As String

            ' Get active view
            Dim pMxDoc As IMxDocument
            Dim pActiveView As IActiveView

            pMxDoc = CType(m_application.Document, IMxDocument)
            pActiveView = pMxDoc.ActiveView

            Dim pContentsView As IContentsView

            pContentsView = pMxDoc.CurrentContentsView

            ' If several items are selected in the table of contents, SelectedItem is a set rather
            ' than a layer, so the warning appears then as well.
            If TypeOf pContentsView.SelectedItem Is IGeoFeatureLayer = False Then
                MsgBox("You must first select a Feature Layer in ArcMap table of contents before using this tool.", MsgBoxStyle.Exclamation, "Select Feature Layer")
                Return
            Else
                pGeoFeatureLayer = pContentsView.SelectedItem

                Dim pFeatureRenderer1 As IFeatureRenderer
                pFeatureRenderer1 = pGeoFeatureLayer.Renderer
                ' The empty branches accept four renderer kinds. Any other renderer shows the
                ' warning, and the tool returns before the dialog is built.
                If TypeOf pFeatureRenderer1 Is ISimpleRenderer = True Then
                ElseIf TypeOf pFeatureRenderer1 Is IUniqueValueRenderer = True Then
                ElseIf TypeOf pFeatureRenderer1 Is IClassBreaksRenderer = True Then
                ElseIf TypeOf pFeatureRenderer1 Is IBivariateRenderer = True Then
                Else
                    MsgBox("Only Single Symbol, Unique Value and Graduated Symbol legends are supported with this tool.", MsgBoxStyle.Exclamation, "Unsupported Legend Type")
                    Return
                End If
            End If

            pGeoFeatureLayer = pContentsView.SelectedItem

            pFeatureLayer = pGeoFeatureLayer
            pFeatureClass = pGeoFeatureLayer.FeatureClass()

            pLayerDefinition = pFeatureLayer
            pFeatureSelection = pFeatureLayer

            ' Ensure renderer has been flushed from any current editing in the renderer UI
            bRendererIsValid = False
            If bRendererIsValid = True Then
                pFeatureRenderer = pGeoFeatureLayer.Renderer()
                bAllowApplyDefinitionQuery = True

                If TypeOf pFeatureRenderer Is IUniqueValueRenderer = True Then
                    pUniqueValueRenderer = pFeatureRenderer

                    If pUniqueValueRenderer.FieldCount > 1 Then
                        bAllowApplyDefinitionQuery = False
                    End If
                End If


                If TypeOf pFeatureRenderer Is IBivariateRenderer = True Then
                    pBivariateRenderer = pFeatureRenderer
                    pFeatureRenderer = pBivariateRenderer.MainRenderer ' we are scripting a uniqval renderer currently

                    pUniqueValueRenderer = pFeatureRenderer
                    If pUniqueValueRenderer.FieldCount > 1 Then
                        bAllowApplyDefinitionQuery = False
                    End If
                End If
            End If

            If True = True Then
                ' The field list comes from the layer's display table rather than from the bare
                ' feature class.
                pDisplayTable = pFeatureLayer
                pTable = pDisplayTable.DisplayTable()
            Else
                pTable = pFeatureClass
            End If

            oLegendLabelerDialog = New FrmLegendLabeler

            oLegendLabelerDialog.Application = m_application

            oLegendLabelerDialog.LstLabelFields.Items.Clear()
            ' The two $$ entries are added first, so index 0 is $$LABEL, which SetSelected below
            ' selects by default.
            oLegendLabelerDialog.LstLabelFields.Items.Add("$$LABEL")
            oLegendLabelerDialog.LstLabelFields.Items.Add("$$VALUE")

            ' This holds the last index. With a FieldCount of 5 the loop visits indexes 0 to 4.
            ' With no fields the bound is -1 and nothing is added.
            intNumFields = pTable.Fields.FieldCount - 1

            For i = 0 To intNumFields

                strFieldName = pTable.Fields.Field(i).AliasName
                ' Option Compare Text makes this comparison case-insensitive, so aliases such as
                ' SHAPE or shape are also left out.
                If strFieldName <> "Shape" Then
                    oLegendLabelerDialog.LstLabelFields.Items.Add(strFieldName)
                End If
            Next i

            ' Apply-all is the starting choice and the definition query option is disabled. The
            ' selection option is enabled only when at least one feature is selected.
            oLegendLabelerDialog.OptApplyAll.Checked = True
            oLegendLabelerDialog.OptApplyDefinitionQuery.Enabled = False

            If pFeatureSelection.SelectionSet.Count > 0 Then
                oLegendLabelerDialog.OptApplySelection.Enabled = True
            Else
                oLegendLabelerDialog.OptApplySelection.Enabled = False
            End If

            oLegendLabelerDialog.LstLabelFields.SetSelected(0, True)
            strExpression = ""
            ' The stored expression, or an empty string, becomes both OriginalExpression and the
            ' editable text, so the two start out equal.
            strExpression = LoadExpressionFromLayer(pGeoFeatureLayer)
            oLegendLabelerDialog.OriginalExpression = strExpression
            oLegendLabelerDialog.TxtExpression.Text = strExpression

            ' The dialog is modal, and Dispose runs only after it closes. If the dialog throws,
            ' Dispose is skipped and control goes to the error handler.
            oLegendLabelerDialog.ShowDialog()
            oLegendLabelerDialog.Dispose()
        Catch ex As Exception
            ' Every failure in the click ends here as an OK-only exclamation dialog, and the sub
            ' returns without rethrowing.
            FENDEVEXExceptionHandler.HandledExceptionManager.ShowDialog("An error has occured while attempting to open the Legend Symbol Labeler" & vbNewLine, "", "", ex, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, FENDEVEXExceptionHandler.HandledExceptionManager.UserErrorDefaultButton.Default)
            Return
        End Try
    End Sub

    Public Overrides ReadOnly Property Checked() As Boolean
        Get

        End Get
    End Property

    ''' <summary>
    ''' Scans the layer's extensions in index order and returns the first non-empty
    ''' SelriNexLegendLabelExpression property found on a property-set extension, or an empty string
    ''' if there is none. Because of On Error Resume Next, a layer without ILayerExtensions leaves
    ''' pLayerExtensions as Nothing. A property set that lacks the property leaves varTemp empty. In
    ''' neither case does an error reach the caller.
    ''' </summary>
    Public Function LoadExpressionFromLayer(ByRef pLayer As ILayer) As String
        Dim strExpression As String
        Dim pLayerExtensions As ILayerExtensions
        Dim pUnk As stdole.IUnknown
        Dim pPropset As IPropertySet
        Dim bFound As Boolean
        Dim v As Object
        Dim varTemp As String = ""
        strExpression = ""
        bFound = False

        On Error Resume Next

        ' Search for stored data label expression for the specified layer
        pLayerExtensions = pLayer
        If pLayerExtensions Is Nothing Then
            ' do nothing
        Else
            ' The counter is an Object. With an ExtensionCount of 0 the bound is -1 and the loop
            ' body never runs.
            For v = 0 To pLayerExtensions.ExtensionCount - 1
                pUnk = pLayerExtensions.Extension(v)
                If TypeOf pUnk Is IPropertySet = True Then
                    pPropset = pUnk
                    On Error Resume Next
                    varTemp = pPropset.GetProperty("SelriNexLegendLabelExpression")
                    ' An empty value counts as not found, so a blank stored expression lets the
                    ' search move on to the next extension.
                    If Len(varTemp) > 0 Then
                        bFound = True
                        Exit For
                    End If
                End If
            Next
        End If

        If bFound = True Then
            strExpression = varTemp
        End If

        LoadExpressionFromLayer = strExpression


    End Function
    
End Class
