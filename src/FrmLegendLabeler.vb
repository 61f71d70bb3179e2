' Builds a label expression for the layer selected in the ArcMap table of contents and hands it to
' a labeler object that rewrites that layer's legend labels. On load the form reads per-user
' options from the registry, then the quick-pick list, then any settings stored earlier on the
' layer itself, while a guard flag stops change handlers from reacting to these loads. Apply
' copies the form's choices onto the labeler and can build a map-unit polygon from the data frame
' or a map series page to limit the features used. It then generates and sets the labels,
' refreshes legends and stores the settings back on the layer. Quick picks are registry values
' named in a comma-joined QuickPickList value, and expressions can also go to and from text files.
' Option Compare Text makes the plain = and <> string comparisons in this file case-insensitive,
' so "true" matches "TRUE" and "X.TXT" ends in "txt".
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports Microsoft.VisualBasic.Compatibility.VB6

Imports FENDEVEXMapSeries

''' <summary>
''' Dialog that builds a legend-label expression for the layer selected in the table of contents and
''' applies it. Per-user tool options live under HKCU Software\SelriNex\LegendSymbolLabeler.
''' Per-layer settings live in an IPropertySet that is added to the layer as a layer extension.
''' </summary>
Friend Class FrmLegendLabeler
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Expression found on the layer when the form loaded, or empty when the layer held none. Reset
    ''' writes it back to the layer.
    ''' </summary>
    Public OriginalExpression As String = ""

    ''' <summary>
    ''' Host application, set through the Application property. Load reads the document from it, so
    ''' it must be set before the form is shown.
    ''' </summary>
    Private m_pApp As IApplication
    ''' <summary>
    ''' Document taken from the application in Load. The handlers get the active view, the contents
    ''' view and the selected layer through it.
    ''' </summary>
    Private m_pDoc As IMxDocument
    ''' <summary>
    ''' Labeler created in Load and released in FormClosed. Its option properties are set just
    ''' before each MakeLabels, VerifyExpression or ResetLabels call.
    ''' </summary>
    Private pLegendSymbolLabeler As FENDEVEXLegendSymbolLabeler
    ''' <summary>
    ''' Introduction page captured in Load before GetToolOptions may remove it from the tab control,
    ''' so chkShowIntroduction can insert it again later.
    ''' </summary>
    Private m_TabPageIntroduction As TabPage
    Private m_TabPageRegister As TabPage
    Private m_TabPagePurchase As TabPage
    ''' <summary>
    ''' True from construction until the end of Load. While it is set the change handlers return at
    ''' once, so filling controls from the registry or the layer neither writes registry values nor
    ''' toggles buttons.
    ''' </summary>
    Private m_bInitializing As Boolean = True

    ''' <summary>
    ''' Only way to hand the form its application. It must run before Load, which dereferences
    ''' m_pApp.
    ''' </summary>
    Public WriteOnly Property Application() As IApplication
        Set(ByVal Value As IApplication)
            m_pApp = Value
        End Set
    End Property

    ''' <summary>
    ''' Persists the wrap option to the tool's registry key as the string "FALSE" when unchecked and
    ''' "TRUE" otherwise, so an indeterminate state counts as TRUE. GetToolOptions reads the same
    ''' value back on the next load.
    ''' </summary>
    Private Sub chkWrapLabels_CheckStateChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles chkWrapLabels.CheckStateChanged
        If m_bInitializing Then Exit Sub
        On Error GoTo psError
        Dim sValue As String

        If chkWrapLabels.CheckState = CheckState.Unchecked Then
            sValue = "FALSE"
        Else
            sValue = "TRUE"
        End If

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim KeyParent As Microsoft.Win32.RegistryKey
        KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
        ' OpenSubKey returns Nothing rather than raising when the key is absent, and this code
        ' never creates the base key, so a missing key ends in the message below instead of a
        ' saved setting.
        regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler", True)  'Get Sub Key
        If Not regKey Is Nothing Then
            regKey.SetValue("Wrap Labels", sValue)
        Else
            MsgBox("Error attempting to find saved settings!  Please reinstall the Legend Symbol Labeler!", MsgBoxStyle.Critical, "Unable to Save Settings")
        End If
        Exit Sub

psError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Attempting To Save Settings")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Shows help text for the chosen formatting statement. The text must match one of the combo
    ''' items added in Load, ignoring case under Option Compare Text. Anything else, such as text
    ''' typed into the combo, clears the description.
    ''' </summary>
    Private Sub CmbFormattingStatements_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmbFormattingStatements.SelectedIndexChanged
        Dim sStatement As String

        sStatement = CmbFormattingStatements.Text
        If sStatement = ".Abs" Then  'Absolute Value
            lblFormatDescription.Text = ".Abs: Absolute value of a number.  Example: -3.Abs = 3"
        ElseIf sStatement = ".FormatCurrency" Then  'Format as currency
            lblFormatDescription.Text = ".FormatCurrency: Number formatted to system currency.  Example: 100.FormatCurrency = $100.00"
        ElseIf sStatement = ".Format(Instructions)" Then  'Format using instructions
            lblFormatDescription.Text = ".Format(Instructions): Format strings, numbers and dates using instructions.  See Help for examples."
        ElseIf sStatement = ".FormatNumber(0)" Then  'Format number of decimal places
            lblFormatDescription.Text = ".FormatNumber(0): Sets number of decimal places.  Example: 2.53.FormatNumber(4) = 2.5300"
        ElseIf sStatement = ".LCase" Then  'Lower case
            lblFormatDescription.Text = ".LCase: Sets all characters to lower case.  Example: ""Hello World"".LCase = ""hello world"" "
        ElseIf sStatement = ".Left(0)" Then  'User defined
            lblFormatDescription.Text = ".Left(0): Returns left x number of characters.  Example: ""Hello World"".Left(2) = ""He"" "
        ElseIf sStatement = ".LTrim" Then  'Remove spaces from left
            lblFormatDescription.Text = ".LTrim: Removes spaces to left of string.  Example: ""   Hello World"".LTrim = ""Hello World"" "
        ElseIf sStatement = ".Mid(0,0)" Then  'User defined
            lblFormatDescription.Text = ".Mid(0,0): Returns middle x number of characters.  Example: ""Hello World"".Mid(7,3) = ""Wor"" "
        ElseIf sStatement = ".Replace(Search,Replace)" Then  'User defined
            lblFormatDescription.Text = ".Replace(Search,Replace): Replace string.  Example: ""Hello World"".Replace(o,xx) = ""Hellxx Wxxrld"" "
        ElseIf sStatement = ".Right(0)" Then  'User defined
            lblFormatDescription.Text = ".Right(0): Returns right x number of characters.  Example: ""Hello World"".Right(2) = ""ld"" "
        ElseIf sStatement = ".Round(0)" Then  'round
            lblFormatDescription.Text = ".Round(0): Rounds number to decimal places.  Example: 2.67.Round(0) = 3"
        ElseIf sStatement = ".RTrim" Then  'Remove spaces from right
            lblFormatDescription.Text = ".RTrim: Removes spaces to right of string.  Example: ""Hello World     "".RTrim = ""Hello World"" "
        ElseIf sStatement = ".Spaces(0)" Then  'Insert spaces between characters
            lblFormatDescription.Text = ".Spaces(0): Inserts spaces between characters.  Example: ""GIS"".Spaces(3) = ""G   I   S"" "
        ElseIf sStatement = ".TCase" Then  'Title case
            lblFormatDescription.Text = ".TCase: Sets first character of each word to upper case.  Example: ""hello world"".TCase = ""Hello World"" "
        ElseIf sStatement = ".Trim" Then  'Remove spaces from both ends
            lblFormatDescription.Text = ".Trim: Removes spaces from both sides of string.  Example: ""   Hello World     "".Trim = ""Hello World"" "
        ElseIf sStatement = ".UCase" Then  'Uppercase
            lblFormatDescription.Text = ".UCase: Sets all characters to upper case.  Example: ""Hello World"".UCase = ""HELLO WORLD"" "
        Else
            lblFormatDescription.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Loads the expression saved under the quick pick named by the combo's text. GetValue returns
    ''' Nothing for an unknown name, and Len(Nothing) is 0, so the expression stays unchanged. When
    ''' the expression box already has text, the user must confirm first, and answering No leaves it
    ''' as it is.
    ''' </summary>
    Private Sub CmbQuickPicks_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmbQuickPicks.SelectedIndexChanged
        On Error GoTo psError
        Dim nResponse As Object
        Dim sQuickPickName As String
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim KeyParent As Microsoft.Win32.RegistryKey
        Dim sQuickPick As String

        sQuickPickName = CmbQuickPicks.Text

        KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
        ' Opened read-only because this handler only reads a value.
        regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler\QuickPicks", False)  'Get Sub Key
        If Not regKey Is Nothing Then
            sQuickPick = regKey.GetValue(sQuickPickName)
            If Len(sQuickPick) > 0 Then
                If Len(TxtExpression.Text) > 0 Then
                    'Overwrite current expression?
                    nResponse = MsgBox("Overwrite existing expression?", MsgBoxStyle.YesNo, "Overwrite Expression?")
                    If nResponse = MsgBoxResult.No Then Exit Sub
                    TxtExpression.Text = sQuickPick
                Else
                    TxtExpression.Text = sQuickPick
                End If
            End If
        Else
            MsgBox("Error attempting to find saved quick pick!  Please reinstall the Legend Symbol Labeler!", MsgBoxStyle.Critical, "Unable to Save Settings")
        End If
        Exit Sub

psError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Attempting To Read Quick Pick")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Inserts at the caret, replacing any selected text, either a built-in $$LABEL or $$VALUE
    ''' token or a bracketed field name followed by a summary suffix. The handler expects the
    ''' selected contents item to be a feature layer. Field names are looked up in the layer's
    ''' display table rather than in the feature class.
    ''' </summary>
    Private Sub CmdAddField_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdAddField.Click
        Dim pActiveView As IActiveView = m_pDoc.ActiveView
        Dim pContentsView As IContentsView = m_pDoc.CurrentContentsView
        Dim pGeoLayer As IGeoFeatureLayer = pContentsView.SelectedItem
        Dim pFeatClass As IFeatureClass
        Dim pFeatLayer As IFeatureLayer
        Dim pTable As ITable
        Dim pDispTable As IDisplayTable
        Dim pFields As IFields
        Dim sFieldValue As String
        Dim pField As IField
        Dim nFieldNumber As Short
        Dim sSummaryType As String
        Dim sFieldType As String

        pFeatClass = pGeoLayer.FeatureClass

        pFeatLayer = pGeoLayer
        pDispTable = pFeatLayer
        pTable = pDispTable.DisplayTable
        pFields = pTable.Fields

        sFieldValue = LstLabelFields.Text

        If sFieldValue = "$$LABEL" Then  'Insert builtin field value $$LABEL
            TxtExpression.SelectedText = "$$LABEL"
        ElseIf sFieldValue = "$$VALUE" Then  'Insert builtin field value $$VALUE
            TxtExpression.SelectedText = "$$VALUE"
        Else  'Insert a field
            ' The list text is the field name looked up in the display table. $$LABEL and $$VALUE
            ' are handled above and are never looked up. With no field selected nothing is added.
            nFieldNumber = pTable.FindField(sFieldValue)
            If nFieldNumber = -1 Then Exit Sub
            pField = pFields.Field(nFieldNumber)
            sFieldType = pField.Type

            ' Numeric types (small integer, integer, single, double and object ID) get the numeric
            ' summary list, while string and date fields get the shorter list. For example, a
            ' double field POP with .Sum chosen inserts "[POP].Sum". Every other type, not only
            ' geometry and blob, ends in the message and nothing is inserted.
            If sFieldType = esriFieldType.esriFieldTypeSmallInteger Then  'number
                sSummaryType = SelectSummaryType("Number")
            ElseIf sFieldType = esriFieldType.esriFieldTypeInteger Then  'number
                sSummaryType = SelectSummaryType("Number")
            ElseIf sFieldType = esriFieldType.esriFieldTypeSingle Then  'number
                sSummaryType = SelectSummaryType("Number")
            ElseIf sFieldType = esriFieldType.esriFieldTypeDouble Then  'number
                sSummaryType = SelectSummaryType("Number")
            ElseIf sFieldType = esriFieldType.esriFieldTypeString Then  'string
                sSummaryType = SelectSummaryType("String")
            ElseIf sFieldType = esriFieldType.esriFieldTypeOID Then  'number
                sSummaryType = SelectSummaryType("Number")
            ElseIf sFieldType = esriFieldType.esriFieldTypeDate Then  'string
                sSummaryType = SelectSummaryType("String")
            Else
                MsgBox("Can't summerize Geometry or Blob Fields", MsgBoxStyle.Critical, "Invalid Field Type!")
                Exit Sub
            End If

            ' An empty choice from the summary dialog inserts nothing, so the expression stays
            ' exactly as it was.
            If sSummaryType <> "" Then
                TxtExpression.SelectedText = "[" & sFieldValue & "]" & sSummaryType
                TxtExpression.Focus()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Inserts the statement text verbatim at the caret, placeholders included, for the user to
    ''' edit. For example, ".Round(0)" typed after "[AREA].Sum" gives "[AREA].Sum.Round(0)".
    ''' </summary>
    Private Sub CmdAddFormattingStatement_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdAddFormattingStatement.Click
        Dim sStatement As String

        sStatement = CmbFormattingStatements.Text

        TxtExpression.SelectedText = sStatement
        TxtExpression.Focus()

    End Sub

    ''' <summary>
    ''' Runs the whole labeling pass for the selected layer. It stores the settings on the layer,
    ''' optionally builds a limiting polygon in map units, and sets the labeler's wrap and
    ''' other-values options. It then calls MakeLabels and, only if that succeeds, SetLabels, after
    ''' which it refreshes the contents view and legends, marks the document changed, shows the
    ''' optional warnings and enables Reset.
    ''' </summary>
    Private Sub CmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdApply.Click
        ' With Resume Next, a failing statement is skipped and the next one runs, so the status
        ' bar cleanup at the end still happens after an error.
        On Error Resume Next
        Dim StatusBar As IStatusBar
        Dim pActiveView As IActiveView
        Dim pContentsView As IContentsView
        Dim pLayer As ILayer
        Dim bOK As Boolean
        Dim pFeature As IFeature
        Dim pMapFrame As IMapFrame
        Dim pMap As IMap
        Dim sStatusMessage As String
        Dim sMessage As String
        Dim bUseExtent As Boolean
        Dim pMapActiveView As IActiveView
        Dim pDisplay As IDisplay
        Dim pEnvDispTrans As IDisplayTransformation
        Dim pFeatureEnv As IEnvelope
        Dim nRotation As Double
        Dim pEnvelope As IEnvelope
        Dim pClone As IClone
        Dim pPolyMapUnits As IPolygon
        Dim pGeometryPageUnits As IGeometry
        Dim pPolyPageUnits As IPolygon
        Dim pPolyTransformed As IPolygon
        Dim pPageLayout As IPageLayout
        Dim pOriginalElement As IElement
        Dim pNewElement As IElement
        Dim pClonedActiveView As IActiveView
        Dim sErrorTitle As String
        Dim bOverprintStyle As Boolean
        Dim pMapSeriesMgr As FENDEVEXMapSeriesManager
        Dim nCurrentPage As Integer
        Dim pFeat As IFeature
        Dim pGeomTmp As IGeometry
        Dim pSpatialRefTmp As ISpatialReference
        Dim pMapSpatialRefTmp As ISpatialReference
        Dim pGeomMapUnits As IGeometry
        Dim nIndexphase As Object
        Dim nIndexRotation As Object
        Dim nIndexFrameOffsetX As Short
        Dim nIndexFrameOffsetY As Short
        Dim bIsSeriesFrame As Boolean
        Dim nWrapLength As Short

        StatusBar = m_pApp.StatusBar
        StatusBar.ProgressAnimation.Show()
        StatusBar.ProgressAnimation.Step()
        StatusBar.Message(0) = "Creating Symbol Labels..."

        pActiveView = m_pDoc.ActiveView

        pContentsView = m_pDoc.CurrentContentsView
        pLayer = pContentsView.SelectedItem

        ' Both radio choices are copied to the labeler. When OptApplyAll is the checked one, both
        ' properties are False.
        pLegendSymbolLabeler.ApplyDefinitionQuery = OptApplyDefinitionQuery.Checked
        pLegendSymbolLabeler.ApplySelectionSet = OptApplySelection.Checked

        ' Stored before labeling, so the layer keeps the chosen settings even when generation
        ' fails. The same call repeats after a successful pass.
        SaveExpressionToLayer(pLayer, TxtExpression.Text)

        'Only consider features in view of active data frame (do not draw partially in view features)
        bUseExtent = False  'Initialize
        If chkOnlyUseVisibleExtentFeatures.Checked Then

            ' FindMapFrame gives the layout frame holding the layer. With no frame found,
            ' bUseExtent stays False and MakeLabels runs without a geometry.
            pMapFrame = FindMapFrame(m_pDoc, pLayer)
            If Not pMapFrame Is Nothing Then
                pMap = pMapFrame.Map
                pMapActiveView = pMap
                pDisplay = pMapActiveView.ScreenDisplay
                pOriginalElement = pMapFrame
                ' Combo indexes follow the order of the items added in Load. Indexes 2 and 3 are
                ' the two index-polygon choices, while 0 and 1 fall to the Else branch that uses
                ' the frame's own extent.
                If cmbExtentOption.SelectedIndex > 1 Then  'Check for A or B Intersect Map Series Index Polygon
                    pMapSeriesMgr = New FENDEVEXMapSeriesManager
                    bIsSeriesFrame = pMapSeriesMgr.IsMapSeriesFrame(pMapFrame)
                    ' The page polygon is used only when the frame is a series frame that can draw
                    ' pages. Otherwise the code falls back to the frame extent, just as for
                    ' indexes 0 and 1.
                    If bIsSeriesFrame And pMapSeriesMgr.CanDrawPages(pMapFrame) Then
                        pMapSeriesMgr.SetMapFrame(pMapFrame)
                        nCurrentPage = pMapSeriesMgr.DefaultPage
                        pFeat = pMapSeriesMgr.GetPageFeature(nCurrentPage)
                        ' ShapeCopy gives a separate geometry, so projecting it below leaves the
                        ' index feature's stored shape untouched.
                        pGeomTmp = pFeat.ShapeCopy
                        pSpatialRefTmp = pGeomTmp.SpatialReference
                        pMapSpatialRefTmp = pMap.SpatialReference
                        pGeomMapUnits = pGeomTmp
                        pGeomMapUnits.SpatialReference = pSpatialRefTmp 'set to known SR
                        ' Projected into the map's spatial reference so the polygon handed to
                        ' MakeLabels is in the same coordinates as the map.
                        pGeomMapUnits.Project((pMapSpatialRefTmp)) 'project into map SR
                        bUseExtent = True
                    Else
                        ' The frame element's envelope is cloned so the page-to-map transforms
                        ' below work on a copy rather than on the frame's own geometry.
                        pClone = pOriginalElement.Geometry.Envelope
                        pEnvelope = pClone.Clone
                        ' With a rotated display, the envelope becomes a polygon and the polygon
                        ' returned by TransformRotatedPageUnitsToMapUnits is used, tagged with the
                        ' map's spatial reference. Without rotation, the envelope itself goes to
                        ' TransformRectFromPageToMapUnits and is treated as map units when it is
                        ' turned into a polygon.
                        If pDisplay.DisplayTransformation.Rotation <> 0 Then
                            pGeometryPageUnits = Env2Polygon(pEnvelope)

                            'Convert page to map coordinate system
                            pPolyMapUnits = pGeometryPageUnits
                            pPageLayout = m_pDoc.PageLayout

                            pPolyTransformed = TransformRotatedPageUnitsToMapUnits(pPolyMapUnits, pPageLayout, pMapFrame)
                            pGeometryPageUnits = pPolyMapUnits
                            pGeomMapUnits = pPolyTransformed
                            pGeomMapUnits.SpatialReference = pMapFrame.Map.SpatialReference
                            bUseExtent = True

                        Else
                            'METHOD 2
                            TransformRectFromPageToMapUnits(pEnvelope, m_pDoc, pMapFrame)
                            pGeometryPageUnits = Env2Polygon(pEnvelope)
                            pGeomMapUnits = pGeometryPageUnits

                            bUseExtent = True
                        End If
                    End If
                Else
                    ' Same frame-extent conversion as the fallback above, used for the two
                    ' map-extent choices.
                    pClone = pOriginalElement.Geometry.Envelope
                    pEnvelope = pClone.Clone
                    If pDisplay.DisplayTransformation.Rotation <> 0 Then
                        pGeometryPageUnits = Env2Polygon(pEnvelope)

                        'Convert page to map coordinate system
                        pPolyMapUnits = pGeometryPageUnits
                        pPageLayout = m_pDoc.PageLayout

                        pPolyTransformed = TransformRotatedPageUnitsToMapUnits(pPolyMapUnits, pPageLayout, pMapFrame)
                        pGeometryPageUnits = pPolyMapUnits
                        pGeomMapUnits = pPolyTransformed
                        pGeomMapUnits.SpatialReference = pMapFrame.Map.SpatialReference
                        bUseExtent = True

                    Else
                        'METHOD 2
                        TransformRectFromPageToMapUnits(pEnvelope, m_pDoc, pMapFrame)
                        pGeometryPageUnits = Env2Polygon(pEnvelope)
                        pGeomMapUnits = pGeometryPageUnits

                        bUseExtent = True
                    End If
                End If
            End If
        End If

        'Remember currently selected layer in contents view
        pContentsView.ContextItem = pLayer

        ' The wrap length applies only when wrapping is checked and the text is numeric. CShort
        ' rounds, so "12.7" gives 13, while "0" or "-5" give 0, which turns wrapping off. "40000"
        ' overflows a Short, and under Resume Next the assignment is skipped, so nWrapLength stays
        ' 0 and wrapping is off.
        If chkWrapLabels.CheckState = CheckState.Checked And IsNumeric(txtWrapLength.Text) Then
            nWrapLength = CShort(txtWrapLength.Text)
            If nWrapLength > 0 Then
                pLegendSymbolLabeler.WrapTextIfLongerThan = nWrapLength
            Else
                pLegendSymbolLabeler.WrapTextIfLongerThan = 0
            End If
        Else
            pLegendSymbolLabeler.WrapTextIfLongerThan = 0
        End If

        ' Messages are turned off for this pass, and the handler reports failures itself from the
        ' labeler's Message property.
        pLegendSymbolLabeler.ShowMessages = False

        ' CheckState is used as a Boolean here, so both Checked and Indeterminate count as true.
        If ChkAllOtherValues.CheckState Then
            pLegendSymbolLabeler.UpdateAllOtherValues = True
        Else
            pLegendSymbolLabeler.UpdateAllOtherValues = False
        End If

        ' The geometry is passed only when one of the extent branches completed and set
        ' bUseExtent.
        If bUseExtent Then
            bOK = pLegendSymbolLabeler.MakeLabels(pLayer, TxtExpression.Text, pGeomMapUnits)
        Else
            bOK = pLegendSymbolLabeler.MakeLabels(pLayer, TxtExpression.Text)
        End If
        ' SetLabels runs only after MakeLabels succeeded. Each failure shows the labeler's Message
        ' under its own title, and the later steps are skipped.
        If bOK Then
            bOK = pLegendSymbolLabeler.SetLabels(pLayer)
            If bOK Then
                'Refresh contents view
                pContentsView.Refresh(System.DBNull.Value)

                'Mark document as dirty
                Dim pDocumentDirty As IDocumentDirty
                ' Marking the document dirty makes the changed labels count as an unsaved edit of
                ' the map document.
                pDocumentDirty = m_pDoc
                pDocumentDirty.SetDirty()

                'Refresh all legends in layout view
                RefreshLegends()

                'Enable reset option
                CmdReset.Enabled = True

                'Display warning message
                If ChkAutoRefreshWarning.CheckState Then
                    ' Shown only while the option is checked. That checkbox mirrors the registry
                    ' value written by its CheckStateChanged handler.
                    sStatusMessage = "IMPORTANT: The resulting labels do not ""Auto Refresh"" when the Layer changes!  You must re-apply the labeling expression whenever changes affecting labels are made to the Layer's legend or data source." & vbCrLf & vbCrLf & _
                    "(see the Options tab to disable this message)"
                    MsgBox(sStatusMessage, MsgBoxStyle.Information, "Labels Do Not Auto Refresh!")
                End If

                'Display warning about skipped items
                If pLegendSymbolLabeler.SkippedLegendItems Then
                    ' The skipped-symbols warning needs both the labeler's flag and the user's
                    ' option.
                    If ChkDisplaySkippedWarning.CheckState Then
                        sStatusMessage = "Some legend symbols had no corresponding values in Layer's table and were skipped!" & vbCrLf & vbCrLf & _
                        "(see the Options tab to disable this message)"
                        MsgBox(sStatusMessage, MsgBoxStyle.Exclamation, "Skipped Symbols!")
                    End If
                End If

                'Remember used settings
                SaveExpressionToLayer(pLayer, TxtExpression.Text)

            Else
                ' SetLabels failed after labels were generated, so Reset stays in whatever state
                ' it had.
                sMessage = pLegendSymbolLabeler.Message
                MsgBox(sMessage, MsgBoxStyle.Critical, "Error Setting Legend Labels!")
            End If

        Else
            sMessage = pLegendSymbolLabeler.Message
            MsgBox(sMessage, MsgBoxStyle.Critical, "Error Generating Labels!")
        End If

        ' Runs on every path, including after suppressed errors, so the animation and message set
        ' at the start are always cleared.
        StatusBar.ProgressAnimation.Stop()
        StatusBar.ProgressAnimation.Hide()
        StatusBar.Message(0) = ""

    End Sub

    ''' <summary>
    ''' Hide before Close so the window disappears at once, even when this handler runs at the end
    ''' of OK.
    ''' </summary>
    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdCancel.Click
        Me.Hide()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Deletes the quick pick named in the combo from the registry after confirmation. It then
    ''' removes the combo item, rewrites QuickPickList from the remaining items and reloads the
    ''' list. Any runtime error, such as DeleteValue raising for a name that has no stored value,
    ''' goes to psError.
    ''' </summary>
    Private Sub CmdDeleteQuickPick_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdDeleteQuickPick.Click
        On Error GoTo psError
        Dim sQuickPick As String
        Dim vSetting As Object
        Dim sQuickPickName As String
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim KeyParent As Microsoft.Win32.RegistryKey
        Dim n As Object
        Dim sRegString As String

        'Make sure there is something to delete
        sQuickPickName = CmbQuickPicks.Text
        ' Empty combo text means no pick is chosen, so nothing is deleted and no prompt is shown.
        If Len(sQuickPickName) = 0 Then
            Exit Sub
        End If

        'Confirm Delete
        sQuickPick = "Delete Quick Pick: " & sQuickPickName & "?"
        vSetting = MsgBox(sQuickPick, MsgBoxStyle.YesNo, "Delete Quick Pick?")
        If vSetting = MsgBoxResult.No Then
            Exit Sub
        End If

        'Delete Quick Picks key from registry
        KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
        ' Opened writable because both DeleteValue and SetValue follow.
        regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler\QuickPicks", True)  'Get Sub Key
        If Not regKey Is Nothing Then
            regKey.DeleteValue(sQuickPickName)

            'Remove combo box item
            CmbQuickPicks.Items.RemoveAt(CmbQuickPicks.SelectedIndex)

            'Update quick pick list
            sRegString = ""
            ' Rebuilds the list from the remaining items. For example, "Pop" and "Area" give
            ' "Pop,Area," and the trailing comma is then cut, giving "Pop,Area". With no items
            ' left, an empty string is stored.
            For n = 0 To CmbQuickPicks.Items.Count - 1
                sRegString = sRegString & Microsoft.VisualBasic.Compatibility.VB6.GetItemString(CmbQuickPicks, n) & ","
            Next n
            If Len(sRegString) > 0 Then
                sRegString = Microsoft.VisualBasic.Left(sRegString, Len(sRegString) - 1)
            End If
            regKey.SetValue("QuickPickList", sRegString)
            UpdateQuickPickList()

        Else
            MsgBox("Error attempting to find delete settings!  Please reinstall the Legend Symbol Labeler!", MsgBoxStyle.Critical, "Unable to Delete Settings")
        End If

        Exit Sub

psError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Attempting To Delete Settings")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Replaces the expression with the whole content of a text file chosen by the user. Setting
    ''' the text fires TextChanged, which enables the buttons when the file is not empty.
    ''' </summary>
    Private Sub CmdLoadExpression_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdLoadExpression.Click
        Dim sFile As String
        Dim sExpression As String

        ' The default name is used when there is none yet or when the previous name does not end
        ' in "txt", compared ignoring case.
        If Len(CommonDialog1Open.FileName) <= 0 Then
            CommonDialog1Open.FileName = "LabelExpression.txt"
        ElseIf Microsoft.VisualBasic.Right(CommonDialog1Open.FileName, 3) <> "txt" Then
            CommonDialog1Open.FileName = "LabelExpression.txt"
        End If

        CommonDialog1Open.Filter = "Text Document (*.txt)|*.txt|All files (*.*)|*.*"
        CommonDialog1Open.FileName = CommonDialog1Open.FileName 'sets the default file name
        CommonDialog1Open.FilterIndex = 1

        If CommonDialog1Open.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        sFile = CommonDialog1Open.FileName
        If Len(sFile) = 0 Then
            Exit Sub
        End If

        ' File number 1 is fixed. Finally closes it even when the read fails, so a later
        ' FileOpen(1, ...) does not find the number still in use. InputString with LOF(1) reads
        ' the full length of the file.
        FileOpen(1, sFile, OpenMode.Input)
        Try
            sExpression = InputString(1, LOF(1))
        Finally
            FileClose(1)
        End Try
        TxtExpression.Text = sExpression

    End Sub

    ''' <summary>
    ''' Asks the labeler to undo the labels on the selected layer. On success it refreshes the
    ''' contents view and the layout legends. The layer's stored expression then goes back to
    ''' OriginalExpression, while the other stored options are taken from the current controls.
    ''' </summary>
    Private Sub CmdReset_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdReset.Click
        Dim pActiveView As IActiveView
        Dim pContentsView As IContentsView
        Dim pLayer As ILayer
        Dim bOK As Boolean
        Dim sMessage As String

        pActiveView = m_pDoc.ActiveView

        pContentsView = m_pDoc.CurrentContentsView
        pLayer = pContentsView.SelectedItem

        'Remember currently selected layer in contents view
        pContentsView.ContextItem = pLayer

        pLegendSymbolLabeler.ShowMessages = False
        ' ShowMessages is off here, as in Apply, so a failure is shown from Message below.
        bOK = pLegendSymbolLabeler.ResetLabels(pLayer)
        If bOK Then
            pContentsView.Refresh(System.DBNull.Value)
            RefreshLegends()

            'Save original label expression
            SaveExpressionToLayer(pLayer, OriginalExpression)

        Else
            sMessage = pLegendSymbolLabeler.Message
            MsgBox(sMessage, MsgBoxStyle.Critical, "Error Attempting To Reset Labels!")
        End If

    End Sub

    ''' <summary>
    ''' Writes the current expression to a text file of the user's choosing, using the same
    ''' default-name rule as loading.
    ''' </summary>
    Private Sub CmdSaveExpression_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdSaveExpression.Click
        Dim sFile As String

        If Len(CommonDialog1Save.FileName) <= 0 Then
            CommonDialog1Save.FileName = "LabelExpression.txt"
        ElseIf Microsoft.VisualBasic.Right(CommonDialog1Save.FileName, 3) <> "txt" Then
            CommonDialog1Save.FileName = "LabelExpression.txt"
        End If

        CommonDialog1Save.Filter = "Text Document (*.txt)|*.txt|All files (*.*)|*.*"
        CommonDialog1Save.FileName = CommonDialog1Save.FileName 'sets the default file name
        CommonDialog1Save.FilterIndex = 1

        If CommonDialog1Save.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        sFile = CommonDialog1Save.FileName
        If Len(sFile) = 0 Then
            Exit Sub
        End If

        ' A name not ending in "txt" gets ".txt" added, so "labels" becomes "labels.txt". Because
        ' only the last three characters are checked, "mytxt" is kept as it is.
        If Microsoft.VisualBasic.Right(sFile, 3) <> "txt" Then
            sFile = sFile & ".txt"
        End If

        ' Output mode replaces any existing file, and PrintLine adds a line end after the
        ' expression.
        FileOpen(1, sFile, OpenMode.Output)
        PrintLine(1, TxtExpression.Text)
        FileClose(1)

        MsgBox("Expression has been saved to: " & sFile, MsgBoxStyle.Information)

    End Sub

    ''' <summary>
    ''' Stores the current expression in the registry under a name from an input box, adding the
    ''' name to the combo when it is new. It then rewrites QuickPickList from all combo items and
    ''' reloads the list. The base tool key must already exist, but the QuickPicks subkey is created
    ''' on first use.
    ''' </summary>
    Private Sub CmdSaveQuickPick_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdSaveQuickPick.Click
        On Error GoTo psFunctionError
        Dim vSetting As Object
        Dim sQuickPickName As String
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim KeyParent As Microsoft.Win32.RegistryKey
        Dim bExistingQuickPick As Boolean
        Dim sRegString As String
        Dim n As Object

        'Get name for new quick pick
        sQuickPickName = InputBox("Enter Quick Pick Name:", "Save Quick Pick", "")
        ' Commas become spaces because QuickPickList joins names with commas, so "Pop, Area"
        ' becomes "Pop  Area". Cancel returns an empty string, which ends the handler, as does a
        ' blank name.
        sQuickPickName = Trim(sQuickPickName)
        sQuickPickName = Replace(sQuickPickName, ",", " ")
        If sQuickPickName = "" Then
            Exit Sub
        End If

        'Determine if quick pick name already exists in the combo box
        bExistingQuickPick = False
        ' Names are compared ignoring case, so "pop" matches an existing "Pop". The loop runs to
        ' the end, but the flag only ever goes from False to True.
        For n = 0 To CmbQuickPicks.Items.Count - 1
            If StrComp(sQuickPickName, Microsoft.VisualBasic.Compatibility.VB6.GetItemString(CmbQuickPicks, n), CompareMethod.Text) = 0 Then
                bExistingQuickPick = True
            End If
        Next n
        ' A duplicate needs confirmation and is not added again, while a new name is added to the
        ' combo before the registry write so the rebuilt list includes it.
        If bExistingQuickPick Then
            vSetting = MsgBox("This quick pick name already exists!" & vbCrLf & vbCrLf & "Update existing quick pick?", MsgBoxStyle.YesNo, "Overwrite Quick Pick?")
            If vSetting = MsgBoxResult.No Then
                Exit Sub
            End If
        Else
            CmbQuickPicks.Items.Add(sQuickPickName)
        End If

        'Update registry
        KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
        regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler", True)  'Get Sub Key
        If Not regKey Is Nothing Then
            regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler\QuickPicks", True)  'Get SubSub Key
            If regKey Is Nothing Then
                KeyParent.CreateSubKey("Software\SelriNex\LegendSymbolLabeler\QuickPicks")
                regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler\QuickPicks", True)  'Get SubSub Key
                If regKey Is Nothing Then
                    GoTo psError
                Else
                    ' Line breaks become spaces so each pick is stored as a one-line string. A
                    ' two-line expression is joined with a single space.
                    regKey.SetValue(sQuickPickName, Replace(TxtExpression.Text, vbCrLf, " "))
                End If
            Else
                regKey.SetValue(sQuickPickName, Replace(TxtExpression.Text, vbCrLf, " "))
            End If

            'Create QuickPickList sub key
            sRegString = ""
            For n = 0 To CmbQuickPicks.Items.Count - 1
                sRegString = sRegString & Microsoft.VisualBasic.Compatibility.VB6.GetItemString(CmbQuickPicks, n) & ","
            Next n
            ' At least one combo item exists at this point, either the matched name or the one
            ' just added, so the string is never empty when the trailing comma is cut.
            sRegString = Microsoft.VisualBasic.Left(sRegString, Len(sRegString) - 1)
            ' regKey now points to the QuickPicks subkey, so the list is stored beside the picks
            ' it names.
            regKey.SetValue("QuickPickList", sRegString)
            UpdateQuickPickList()
        Else
' Reached when the base key is missing and also through GoTo when the QuickPicks key could not be
' opened after creating it.
psError:
            MsgBox("Error attempting to save settings!  Please reinstall the Legend Symbol Labeler!", MsgBoxStyle.Critical, "Unable to Save Settings")
        End If

        Exit Sub

' Runtime errors anywhere above end here, with the system's description shown.
psFunctionError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Attempting To Save Settings")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Opens the field values dialog for the field selected in the list. It passes the same record
    ''' choice Apply uses and centres the dialog over this form.
    ''' </summary>
    Private Sub CmdShowValues_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdShowValues.Click
        Dim pFieldValues As FrmFieldValues

        pFieldValues = New FrmFieldValues
        pFieldValues.Application = m_pApp

        'Pass current records selection to table values asking for
        pFieldValues.mbOptApplyDefinitionQuery = OptApplyDefinitionQuery.Checked
        pFieldValues.mbOptApplySelection = OptApplySelection.Checked

        pFieldValues.msFieldName = LstLabelFields.Text

        ' Centre alignment, computed in twips and converted back. For example, a form at left 100
        ' px with width 600 px and a dialog 200 px wide gives 100 + 300 - 100 = 300 px.
        pFieldValues.Left = (TwipsToPixelsX(PixelsToTwipsX(Left) + (PixelsToTwipsX(Width) / 2) - (PixelsToTwipsX(pFieldValues.Width) / 2)))
        pFieldValues.Top = (TwipsToPixelsY(PixelsToTwipsY(Top) + (PixelsToTwipsY(Height) / 2) - (PixelsToTwipsY(pFieldValues.Height) / 2)))

        pFieldValues.ShowDialog()
    End Sub

    ''' <summary>
    ''' Checks the expression against the selected layer without applying it. Unlike Apply and
    ''' Reset, ShowMessages is set True here. The detailed check uses the checkbox state, with
    ''' Checked passed as true.
    ''' </summary>
    Private Sub CmdVerifyExpression_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdVerifyExpression.Click
        Dim pActiveView As IActiveView = m_pDoc.ActiveView
        Dim pContentsView As IContentsView = m_pDoc.CurrentContentsView
        Dim pLayer As ILayer = pContentsView.SelectedItem
        Dim bOK As Boolean

        pLegendSymbolLabeler.ApplyDefinitionQuery = OptApplyDefinitionQuery.Checked
        pLegendSymbolLabeler.ApplySelectionSet = OptApplySelection.Checked

        pLegendSymbolLabeler.ShowMessages = True
        bOK = pLegendSymbolLabeler.VerifyExpression(pLayer, TxtExpression.Text, True, ChkDetailedVerify.CheckState)

    End Sub

    ''' <summary>
    ''' Loads in a fixed order. It fills the fixed combo lists and default control states, reads
    ''' registry options, then the quick picks, then the layer's stored settings, so the layer
    ''' settings override the registry ones, such as the wrap option. Only then does it clear the
    ''' guard and run TextChanged once to set the buttons.
    ''' </summary>
    Private Sub FrmLegendLabeler_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        m_bInitializing = True

        ' Fails unless the Application property was set before showing the form.
        m_pDoc = m_pApp.Document
        pLegendSymbolLabeler = New FENDEVEXLegendSymbolLabeler
        ' Captured while the introduction page is still at index 0, because GetToolOptions may
        ' remove it a few lines later.
        m_TabPageIntroduction = SSTab1.TabPages.Item(0)

        'Build combo box with formatting statments
        CmbFormattingStatements.Items.Add(".Abs")
        CmbFormattingStatements.Items.Add(".FormatCurrency")
        CmbFormattingStatements.Items.Add(".Format(Instructions)")
        CmbFormattingStatements.Items.Add(".FormatNumber(0)")
        CmbFormattingStatements.Items.Add(".LCase")
        CmbFormattingStatements.Items.Add(".Left(0)")
        CmbFormattingStatements.Items.Add(".LTrim")
        CmbFormattingStatements.Items.Add(".Mid(0,0)")
        CmbFormattingStatements.Items.Add(".Replace(Search,Replace)")
        CmbFormattingStatements.Items.Add(".Right(0)")
        CmbFormattingStatements.Items.Add(".Round(0)")
        CmbFormattingStatements.Items.Add(".RTrim")
        CmbFormattingStatements.Items.Add(".Spaces(0)")
        CmbFormattingStatements.Items.Add(".TCase")
        CmbFormattingStatements.Items.Add(".Trim")
        CmbFormattingStatements.Items.Add(".UCase")
        CmbFormattingStatements.SelectedIndex = 0
        lblFormatDescription.Text = ".Abs: Absolute value of a number.  Example: -3.Abs = 3"

        chkOnlyUseVisibleExtentFeatures.Checked = False
        chkDoNotAutoRefreshLegend.Checked = False
        ' The order of these four items defines the index meaning used in Apply (above 1 means
        ' index polygon) and stored as the layer's extent option.
        cmbExtentOption.Items.Clear()
        cmbExtentOption.Items.Add("Intersect map extent")
        cmbExtentOption.Items.Add("Are completely within map extent")
        cmbExtentOption.Items.Add("Intersect index polygon")
        cmbExtentOption.Items.Add("Are completely within index polygon")
        cmbExtentOption.Text = cmbExtentOption.Items.Item(0).ToString
        cmbExtentOption.SelectedIndex = 0

        CmdSaveExpression.Enabled = False
        CmdSaveQuickPick.Enabled = False
        CmdVerifyExpression.Enabled = False
        CmdReset.Enabled = False
        ' The TextChanged call at the end of Load sets these buttons again from the expression
        ' that OnClick or the layer's saved settings put in TxtExpression.
        If Len(TxtExpression.Text) > 0 Then
            CmdApply.Enabled = True
            CmdOK.Enabled = True
        Else
            CmdApply.Enabled = False
            CmdOK.Enabled = False
        End If

        OptApplyAll.Checked = True

        ' The layer's settings are read last, so for options present in both places the layer
        ' value wins over the registry value.
        GetToolOptions()
        UpdateQuickPickList()
        GetLayerSavedToolOptions()

        ' When the introduction page stays, index 1 is the page after it. When it was removed,
        ' that same page has moved to index 0, so both choices open the same page.
        If chkShowIntroduction.CheckState = CheckState.Checked Then
            SSTab1.SelectedIndex = 1
        Else
            SSTab1.SelectedIndex = 0
        End If

        ' The guard is cleared before TextChanged is called, or that handler would return without
        ' setting the buttons.
        m_bInitializing = False
        TxtExpression_TextChanged(TxtExpression, New System.EventArgs())

    End Sub
    ''' <summary>
    ''' Drops the references the form holds to the document, the labeler and the tab pages.
    ''' </summary>
    Private Sub FrmLegendLabeler_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        m_pDoc = Nothing
        pLegendSymbolLabeler = Nothing
        m_TabPageIntroduction = Nothing
        m_TabPagePurchase = Nothing
        m_TabPageRegister = Nothing
    End Sub

    ''' <summary>
    ''' A double-click on a field does the same as the add-field button.
    ''' </summary>
    Private Sub LstLabelFields_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles LstLabelFields.DoubleClick
        CmdAddField_Click(CmdAddField, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' The save, verify, apply, OK and save-quick-pick buttons are enabled only while the
    ''' expression is non-empty. Whitespace alone counts as non-empty.
    ''' </summary>
    Private Sub TxtExpression_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TxtExpression.TextChanged
        Dim NewExpression As String

        If m_bInitializing Then Exit Sub

        NewExpression = TxtExpression.Text
        If NewExpression = "" Then
            CmdSaveExpression.Enabled = False
            CmdVerifyExpression.Enabled = False
            CmdApply.Enabled = False
            CmdOK.Enabled = False
            CmdSaveQuickPick.Enabled = False
        Else
            CmdSaveExpression.Enabled = True
            CmdVerifyExpression.Enabled = True
            CmdApply.Enabled = True
            CmdOK.Enabled = True
            CmdSaveQuickPick.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Shows a modal list of summary suffixes fitting the field kind and returns the chosen text.
    ''' Any value other than "String" (ignoring case) gets the numeric list. Both lists start with
    ''' .First selected, at index 1 in the string list and index 2 in the numeric one.
    ''' </summary>
    Private Function SelectSummaryType(ByRef ValueType As String) As String
        Dim pFrmList As FrmList

        pFrmList = New FrmList
        pFrmList.Text = "Select Field Summary Type"
        pFrmList.lblPrompt.Text = "Please select Field summary method:"
        pFrmList.txtCurrentValue.Text = ""

        pFrmList.Left =
        (TwipsToPixelsX(PixelsToTwipsX(Left) + (PixelsToTwipsX(Width) / 2) - (PixelsToTwipsX(pFrmList.Width) / 2)))
        pFrmList.Top =
        (TwipsToPixelsY(PixelsToTwipsY(Top) + (PixelsToTwipsY(Height) / 2) - (PixelsToTwipsY(pFrmList.Height) / 2)))

        If ValueType = "String" Then
            pFrmList.lstChoices.Items.Clear()
            pFrmList.lstChoices.Items.Add(".Count")
            pFrmList.lstChoices.Items.Add(".First")
            pFrmList.lstChoices.Items.Add(".Last")
            pFrmList.lstChoices.SelectedIndex = 1
            pFrmList.ShowDialog()
        Else
            pFrmList.lstChoices.Items.Clear()
            pFrmList.lstChoices.Items.Add(".Average")
            pFrmList.lstChoices.Items.Add(".Count")
            pFrmList.lstChoices.Items.Add(".First")
            pFrmList.lstChoices.Items.Add(".Last")
            pFrmList.lstChoices.Items.Add(".Maximum")
            pFrmList.lstChoices.Items.Add(".Minimum")
            pFrmList.lstChoices.Items.Add(".StdDev")
            pFrmList.lstChoices.Items.Add(".Sum")
            pFrmList.lstChoices.SelectedIndex = 2
            pFrmList.ShowDialog()
        End If
        ' Read after the modal dialog closes. txtCurrentValue was cleared before showing, so the
        ' result is empty unless the dialog put a choice there.
        SelectSummaryType = pFrmList.txtCurrentValue.Text
        pFrmList.Dispose()
    End Function

    ''' <summary>
    ''' Reads the per-user options from the tool's registry key into the checkboxes and the wrap
    ''' length, and removes the introduction tab when it is not to be shown. Any error jumps to
    ''' psError, which simply exits, so options not yet read keep their designer values.
    ''' </summary>
    Private Sub GetToolOptions()
        On Error GoTo psError
        Dim sDisplayRefreshMsg, sShowIntroduction, sShowPurchase, sShowRegister, sShowSkippedMsg, sWrapLabels, sWrapLength As String
        Dim KeyParent As Microsoft.Win32.RegistryKey
        Dim regKey As Microsoft.Win32.RegistryKey

        KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
        ' With the key absent, every control keeps its designer state and the introduction tab
        ' stays in place.
        regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler", True)  'Get Sub Key
        If Not regKey Is Nothing Then
            sDisplayRefreshMsg = regKey.GetValue("Show Auto Refresh Message")
            sShowSkippedMsg = regKey.GetValue("Show Skipped Items Message")
            sWrapLabels = regKey.GetValue("Wrap Labels")
            sWrapLength = regKey.GetValue("Wrap Length")
            sShowIntroduction = regKey.GetValue("Show Introduction Tab")
            sShowPurchase = regKey.GetValue("Show Purchase Tab")
            sShowRegister = regKey.GetValue("Show Register Tab")

            ' Only the string "TRUE" (any case) checks a box. A missing value comes back as
            ' Nothing, which compares as an empty string and unchecks it.
            If sDisplayRefreshMsg = "TRUE" Then
                ChkAutoRefreshWarning.CheckState = CheckState.Checked
            Else
                ChkAutoRefreshWarning.CheckState = CheckState.Unchecked
            End If
            If sShowSkippedMsg = "TRUE" Then
                ChkDisplaySkippedWarning.CheckState = CheckState.Checked
            Else
                ChkDisplaySkippedWarning.CheckState = CheckState.Unchecked
            End If
            If sWrapLabels = "TRUE" Then
                chkWrapLabels.CheckState = CheckState.Checked
            Else
                chkWrapLabels.CheckState = CheckState.Unchecked
            End If
            ' A missing or non-numeric wrap length shows as "50".
            If IsNumeric(sWrapLength) Then
                txtWrapLength.Text = sWrapLength
            Else
                txtWrapLength.Text = "50"
            End If
            If sShowIntroduction = "TRUE" Then
                chkShowIntroduction.CheckState = CheckState.Checked
            Else
                chkShowIntroduction.CheckState = CheckState.Unchecked
                SSTab1.TabPages.RemoveByKey("TabPageIntroduction")
            End If
        End If
' The normal path also falls through this label and exits.
psError:
        Exit Sub

    End Sub

    ''' <summary>
    ''' Walks every element of the page layout and, for each legend frame, refreshes the legend,
    ''' then resizes the frame to the legend's bounds and redraws it. Redrawing both before and
    ''' after the resize repaints the area of the old size and the area of the new size.
    ''' </summary>
    Private Sub RefreshLegends()
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pElement As IElement
        Dim pMapSurroundFrame As IMapSurroundFrame
        Dim plegend As ILegend
        Dim pEnvelope As IEnvelope

        pGraphicsContainer = m_pDoc.PageLayout
        ' Reset puts the enumeration before the first element, so Next starts from the beginning
        ' rather than where an earlier walk stopped.
        pGraphicsContainer.Reset()
        pElement = pGraphicsContainer.Next
        Do Until pElement Is Nothing
            If TypeOf pElement Is IMapSurroundFrame Then  'Map Surround Frame
                pMapSurroundFrame = pElement
                If TypeOf (pMapSurroundFrame.MapSurround) Is ILegend Then  'legend
                    plegend = pMapSurroundFrame.MapSurround
                    plegend.Refresh()
                    m_pDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, pElement, Nothing)
                    pEnvelope = New Envelope
                    ' QueryBounds fills the new envelope with the legend's extent, given the
                    ' frame's current envelope and the screen display. Assigning it makes the
                    ' frame fit the relabelled legend.
                    plegend.QueryBounds(m_pDoc.ActiveView.ScreenDisplay, pElement.Geometry.Envelope, pEnvelope)
                    pElement.Geometry = pEnvelope
                    plegend.Refresh()
                    m_pDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, pElement, Nothing)
                    pEnvelope = Nothing
                End If
            End If
            pElement = pGraphicsContainer.Next
        Loop
    End Sub

    ''' <summary>
    ''' Refills the quick pick combo from the comma-joined QuickPickList value and enables Delete
    ''' only when items result. With no QuickPicks key or an empty list, it returns without touching
    ''' the combo or the Delete button.
    ''' </summary>
    Private Sub UpdateQuickPickList()
        Dim s As String
        Dim regKey, KeyParent As Microsoft.Win32.RegistryKey
        Dim sRegString As String
        Dim sArray() As String
        Dim nNumber As Integer

        KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
        regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler\QuickPicks", True)  'Get Sub Key
        If regKey Is Nothing Then
            Exit Sub
        End If

        sRegString = regKey.GetValue("QuickPickList")
        If Len(sRegString) = 0 Then
            Exit Sub
        End If
        ' Empty pieces are skipped, so "A,,B" gives the two items A and B.
        sArray = Split(sRegString, ",")

        CmbQuickPicks.Items.Clear()
        For nNumber = 0 To UBound(sArray)
            s = sArray(nNumber)
            If Len(s) > 0 Then
                CmbQuickPicks.Items.Add(s)
            End If
        Next nNumber

        If CmbQuickPicks.Items.Count > 0 Then
            CmdDeleteQuickPick.Enabled = True
        Else
            CmdDeleteQuickPick.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Saves the wrap length to the registry on each edit, but only while the text is numeric.
    ''' Typing "5" and then "5a" stores "5" and leaves it there.
    ''' </summary>
    Private Sub txtWrapLength_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtWrapLength.TextChanged
        Dim sValue As String

        If m_bInitializing Then Exit Sub

        On Error GoTo psError

        If IsNumeric(txtWrapLength.Text) Then
            sValue = txtWrapLength.Text
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim KeyParent As Microsoft.Win32.RegistryKey
            KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
            regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler", True)  'Get Sub Key
            If Not regKey Is Nothing Then
                regKey.SetValue("Wrap Length", sValue)
            Else
                MsgBox("Error attempting to find saved settings!  Please reinstall the Legend Symbol Labeler!", MsgBoxStyle.Critical, "Unable to Save Settings")
            End If
        End If
        Exit Sub

psError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Attempting To Save Settings")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Shows a description of the built-in tokens, or the name, alias, type, length, precision and
    ''' scale of the selected field read from the layer's display table. The dialog is titled with
    ''' the layer name. An unknown field name shows nothing.
    ''' </summary>
    Private Sub CmdShowType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdShowType.Click
        Dim sMessage As String
        Dim sFieldValue As String
        Dim pActiveView As IActiveView
        Dim pContentsView As IContentsView
        Dim pGeoLayer As IGeoFeatureLayer
        Dim pFeatClass As IFeatureClass
        Dim pFeatLayer As IFeatureLayer
        Dim pTable As ITable
        Dim pDispTable As IDisplayTable
        Dim pFields As IFields
        Dim pField As IField
        Dim nFieldNumber As Short

        sMessage = ""
        sFieldValue = LstLabelFields.Text
        If sFieldValue = "$$LABEL" Then  'Insert builtin field value $$LABEL
            sMessage = "$$LABEL - The legend symbol's current label"
            MsgBox(sMessage, MsgBoxStyle.Information, "Field Information")
        ElseIf sFieldValue = "$$VALUE" Then  'Insert builtin field value $$VALUE
            sMessage = "$$VALUE - The legend symbol's current value"
            MsgBox(sMessage, MsgBoxStyle.Information, "Field Information")
        Else 'Show Field Information
            pActiveView = m_pDoc.ActiveView
            pContentsView = m_pDoc.CurrentContentsView
            pGeoLayer = pContentsView.SelectedItem
            pFeatClass = pGeoLayer.FeatureClass

            pFeatLayer = pGeoLayer
            pDispTable = pFeatLayer
            pTable = pDispTable.DisplayTable
            pFields = pTable.Fields

            nFieldNumber = pTable.FindField(sFieldValue)
            If nFieldNumber = -1 Then Exit Sub
            pField = pFields.Field(nFieldNumber)

            sMessage = sMessage & "FIELD INFORMATION" & vbCrLf & vbCrLf
            sMessage = sMessage & "NAME: " & pField.Name.ToString & vbCrLf
            sMessage = sMessage & "ALIAS: " & pField.AliasName.ToString & vbCrLf
            ' ToString on the field type gives the enumeration member's name rather than its
            ' number.
            sMessage = sMessage & "TYPE: " & pField.Type.ToString & vbCrLf
            sMessage = sMessage & "LENGTH: " & pField.Length.ToString & vbCrLf
            sMessage = sMessage & "PRECISION: " & pField.Precision.ToString & vbCrLf
            sMessage = sMessage & "SCALE: " & pField.Scale.ToString & vbCrLf
            MsgBox(sMessage, MsgBoxStyle.Information, "LAYER: " & pGeoLayer.Name.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Stores the expression and the current form options on the layer as a property set added as a
    ''' layer extension. An earlier set holding the expression key is removed first, so repeated
    ''' saves replace the settings instead of adding more sets. Apply calls it with the box text and
    ''' Reset with OriginalExpression.
    ''' </summary>
    Public Sub SaveExpressionToLayer(ByRef pLayer As ESRI.ArcGIS.Carto.ILayer, ByVal sExpression As String)
        Dim bExists As Boolean = False
        Dim bIsPropertySet As Boolean = False
        ' Set before the cast below, so a layer that is not ILayerExtensions leaves pLyrEx as
        ' Nothing instead of raising.
        On Error Resume Next
        Dim I As Object
        Dim pLyrEx As ILayerExtensions = pLayer
        Dim pUnknown As stdole.IUnknown
        Dim pSetProps As IPropertySet
        Dim pProps As IPropertySet
        Dim pUnk As stdole.IUnknown
        Dim sExpression2 As String = ""
        Dim bOnlyUseVisibleExtentFeatures As Boolean
        Dim nExtentOption As Long
        Dim bDoNotAutoRefreshLegend As Boolean
        Dim bWrapLabels As Boolean
        Dim nWrapLength As Double
        Dim bUpdateAllOtherValues As Boolean
        Dim sRecordsetOption As String

        If pLyrEx Is Nothing Then Exit Sub

        For I = 0 To pLyrEx.ExtensionCount - 1
            bIsPropertySet = False
            pUnk = pLyrEx.Extension(I)
            If (TypeOf pUnk Is IPropertySet) Then
                bIsPropertySet = True
                pProps = pUnk
                bExists = ExistsInProperties(pProps, "SelriNexLegendLabelExpression")
                If bExists Then Exit For
            End If
        Next I

        ' The first property set that holds the expression key is replaced. Without one, the new
        ' set is added alongside the existing extensions.
        If bExists Then
            pLyrEx.RemoveExtension(I)
        End If

        ' The default is ALL. A checked selection option overrides the definition-query option,
        ' since it is tested last.
        sRecordsetOption = "ALL"
        If OptApplyDefinitionQuery.Checked Then
            sRecordsetOption = "DEFINITIONQUERY"
        End If
        If OptApplySelection.Checked Then
            sRecordsetOption = "SELECTIONSET"
        End If

        bOnlyUseVisibleExtentFeatures = chkOnlyUseVisibleExtentFeatures.Checked
        nExtentOption = cmbExtentOption.SelectedIndex
        bDoNotAutoRefreshLegend = chkDoNotAutoRefreshLegend.Checked
        bWrapLabels = chkWrapLabels.Checked
        ' A non-numeric wrap length is stored as 25.
        If IsNumeric(txtWrapLength.Text) Then
            nWrapLength = txtWrapLength.Text
        Else
            nWrapLength = 25
        End If
        bUpdateAllOtherValues = ChkAllOtherValues.Checked

        ' These key names, spelled exactly as written, are the ones GetLayerSavedToolOptions looks
        ' up. Renaming one here without the other stops that setting from loading.
        pSetProps = New ESRI.ArcGIS.esriSystem.PropertySet
        pSetProps.SetProperty("SelriNexLegendLabelExpression", sExpression)
        pSetProps.SetProperty("SelriNexLegendLabelRecordsetOption", sRecordsetOption)
        pSetProps.SetProperty("SelriNexLegendLabelConsiderExtent", bOnlyUseVisibleExtentFeatures)
        ' The extent option is stored as text, and GetLayerSavedToolOptions converts it back to a
        ' number when reading.
        pSetProps.SetProperty("SelriNexLegendLabelExtentOption", CStr(nExtentOption))
        pSetProps.SetProperty("SelriNexLegendLabelDoNotAutoRefresh", bDoNotAutoRefreshLegend)
        pSetProps.SetProperty("SelriNexLegendLabelWrapLabelOption", bWrapLabels)
        pSetProps.SetProperty("SelriNexLegendLabelWrapLebelLength", nWrapLength)
        pSetProps.SetProperty("SelriNexLegendLabelUpdateAllOtherValues", bUpdateAllOtherValues)

        pUnknown = pSetProps

        ' The new set is added after any existing extensions.
        pLyrEx.AddExtension(pUnknown)
    End Sub

    ''' <summary>
    ''' OK runs Apply and then closes the form, whether or not Apply succeeded.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdOK.Click
        CmdApply_Click(CmdApply, New System.EventArgs())
        CmdCancel_Click(CmdCancel, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' After confirmation, removes from the selected layer the first property-set extension whose
    ''' stored expression is non-empty. Only one set is removed, and the form's controls are left as
    ''' they are.
    ''' </summary>
    Private Sub cmdClearLayer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClearLayer.Click
        Dim I As Object
        Dim nResult As Object
        Dim bExists As Boolean = False
        Dim bIsPropertySet As Boolean = False
        Dim sTitle As String
        Dim sMessage As String
        Dim pActiveView As IActiveView
        Dim pContentsView As IContentsView
        Dim pLayer As ILayer
        Dim pLyrEx As ILayerExtensions
        Dim pUnknown As stdole.IUnknown
        Dim pProps As IPropertySet
        Dim pUnk As stdole.IUnknown
        Dim sExpression2 As String = ""
        Dim bOnlyUseVisibleExtentFeatures As Boolean
        Dim nExtentOption As Long
        Dim bDoNotAutoRefreshLegend As Boolean
        Dim bWrapLabels As Boolean
        Dim nWrapLength As Double
        Dim bUpdateAllOtherValues As Boolean
        Dim sDefQuery As String

        sMessage = ""

        sMessage = sMessage & "Remove all Legend Labeler properties from Layer?"

        nResult = MsgBox(sMessage, MsgBoxStyle.YesNo, "Remove Label Expression Properties?")
        If nResult = MsgBoxResult.No Then
            Exit Sub
        End If

        pActiveView = m_pDoc.ActiveView
        pContentsView = m_pDoc.CurrentContentsView
        pLayer = pContentsView.SelectedItem

        bExists = False
        bIsPropertySet = False

        ' From here on errors are skipped, covering a non-extensible layer and property sets
        ' without the expression key.
        On Error Resume Next
        pLyrEx = pLayer

        Dim sLabelExpression As String = ""
        If Not pLyrEx Is Nothing Then
            For I = 0 To pLyrEx.ExtensionCount - 1
                bIsPropertySet = False
                pUnk = pLyrEx.Extension(I)
                If (TypeOf pUnk Is IPropertySet) Then
                    bIsPropertySet = True
                    pProps = pUnk
                    sLabelExpression = pProps.GetProperty("SelriNexLegendLabelExpression")
                    If Len(sLabelExpression) > 0 Then
                        bExists = True
                        Exit For
                    End If
                End If
            Next I

            If bExists Then
                pLyrEx.RemoveExtension(I)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fetches all names and values with GetAllProperties and compares each to pItem with = until
    ''' the first match. Under Option Compare Text, string keys match ignoring case. An empty
    ''' property set returns False.
    ''' </summary>
    Private Function ExistsInProperties(ByRef pPropertySet As IPropertySet, ByRef pItem As Object, Optional ByRef AsKey As Boolean = True) As Boolean
        '********************************************************************
        'Purpose: Find if pItem exists in Propertyset.
        'Inputs:  pPropertySet - Propertyset to check
        '         pItem - value in case AsKey = True the item is a key
        '                 otherwise it is an item
        '         AsKey - Default = True - pItem is a key
        'Outputs: False - if pItem does not exists in pPropertySet
        '********************************************************************
        Dim bResult As Boolean = False
        Dim I As Object
        Dim Keys As Object
        Dim Items As Object

        pPropertySet.GetAllProperties(Keys, Items)

        For I = 0 To pPropertySet.Count - 1
            If AsKey Then 'check keys
                If Keys(I) = pItem Then
                    bResult = True
                    Exit For
                End If
            Else 'check items
                If Items(I) = pItem Then
                    bResult = True
                    Exit For
                End If
            End If
        Next I

        Return bResult
    End Function

    ''' <summary>
    ''' Fills the form from every property-set extension on the selected layer. Each key is
    ''' optional, so a missing one leaves its control untouched. When several sets hold the same
    ''' key, the later one wins. Runtime errors are skipped under Resume Next.
    ''' </summary>
    Private Sub GetLayerSavedToolOptions()
        Dim I As Object
        Dim bIsPropertySet As Boolean = False
        Dim pActiveView As IActiveView
        Dim pContentsView As IContentsView
        Dim pLayer As ILayer
        Dim pLyrEx As ILayerExtensions
        Dim pUnknown As stdole.IUnknown
        Dim pProps As IPropertySet
        Dim pUnk As stdole.IUnknown
        Dim sExpression As String
        Dim bOnlyUseVisibleExtentFeatures As Boolean
        Dim nExtentOption As Long
        Dim bDoNotAutoRefreshLegend As Boolean
        Dim bWrapLabels As Boolean
        Dim nWrapLength As Double
        Dim bUpdateAllOtherValues As Boolean
        Dim sRecordsetOption As String

        pActiveView = m_pDoc.ActiveView
        pContentsView = m_pDoc.CurrentContentsView
        pLayer = pContentsView.SelectedItem

        bIsPropertySet = False

        'Get legend labeler expression from layer
        On Error Resume Next
        pLyrEx = pLayer
        If Not pLyrEx Is Nothing Then
            For I = 0 To pLyrEx.ExtensionCount - 1
                pUnk = pLyrEx.Extension(I)
                If (TypeOf pUnk Is IPropertySet) Then
                    pProps = pUnk

                    'read expression
                    If ExistsInProperties(pProps, "SelriNexLegendLabelExpression") Then
                        sExpression = pProps.GetProperty("SelriNexLegendLabelExpression")
                        ' The loaded expression also becomes OriginalExpression, the value Reset
                        ' writes back.
                        OriginalExpression = sExpression
                        TxtExpression.Text = sExpression
                    End If

                    'read recordset option
                    If ExistsInProperties(pProps, "SelriNexLegendLabelRecordsetOption") Then
                        sRecordsetOption = pProps.GetProperty("SelriNexLegendLabelRecordsetOption")
                        If sRecordsetOption = "DEFINITIONQUERY" Then
                            OptApplyDefinitionQuery.Checked = True
                        ElseIf sRecordsetOption = "SELECTIONSET" Then
                            OptApplySelection.Checked = True
                        Else
                            OptApplyAll.Checked = True
                        End If
                    End If

                    'read limit labeler to data frame option
                    If ExistsInProperties(pProps, "SelriNexLegendLabelConsiderExtent") Then
                        bOnlyUseVisibleExtentFeatures = pProps.GetProperty("SelriNexLegendLabelConsiderExtent")
                        If bOnlyUseVisibleExtentFeatures Then
                            chkOnlyUseVisibleExtentFeatures.CheckState = CheckState.Checked
                        Else
                            chkOnlyUseVisibleExtentFeatures.CheckState = CheckState.Unchecked
                        End If
                    End If

                    'read extent option
                    If ExistsInProperties(pProps, "SelriNexLegendLabelExtentOption") Then
                        ' The stored index selects the combo item. An index out of range raises,
                        ' the two lines are skipped and the combo keeps its previous choice.
                        nExtentOption = pProps.GetProperty("SelriNexLegendLabelExtentOption")
                        cmbExtentOption.Text = cmbExtentOption.Items.Item(nExtentOption).ToString
                        cmbExtentOption.SelectedIndex = nExtentOption
                    End If

                    'read do not auto refresh option
                    If ExistsInProperties(pProps, "SelriNexLegendLabelDoNotAutoRefresh") Then
                        bDoNotAutoRefreshLegend = pProps.GetProperty("SelriNexLegendLabelDoNotAutoRefresh")
                        If bDoNotAutoRefreshLegend Then
                            chkDoNotAutoRefreshLegend.CheckState = CheckState.Checked
                        Else
                            chkDoNotAutoRefreshLegend.CheckState = CheckState.Unchecked
                        End If
                    End If

                    'read wrap label option
                    If ExistsInProperties(pProps, "SelriNexLegendLabelWrapLabelOption") Then
                        bWrapLabels = pProps.GetProperty("SelriNexLegendLabelWrapLabelOption")
                        If bWrapLabels Then
                            chkWrapLabels.CheckState = CheckState.Checked
                        Else
                            chkWrapLabels.CheckState = CheckState.Unchecked
                        End If
                    End If

                    'read wrap label length
                    If ExistsInProperties(pProps, "SelriNexLegendLabelWrapLebelLength") Then
                        nWrapLength = pProps.GetProperty("SelriNexLegendLabelWrapLebelLength")
                        ' The stored number is shown as text, so 25 appears as "25".
                        txtWrapLength.Text = nWrapLength
                    End If

                    'read update all other values
                    If ExistsInProperties(pProps, "SelriNexLegendLabelUpdateAllOtherValues") Then
                        bUpdateAllOtherValues = pProps.GetProperty("SelriNexLegendLabelUpdateAllOtherValues")
                        If bUpdateAllOtherValues Then
                            ChkAllOtherValues.CheckState = CheckState.Checked
                        Else
                            ChkAllOtherValues.CheckState = CheckState.Unchecked
                        End If
                    End If
                End If
            Next I
        End If
    End Sub

    ''' <summary>
    ''' Nothing happens on change. The record choice is stored on the layer by SaveExpressionToLayer
    ''' when Apply runs.
    ''' </summary>
    Private Sub OptApplyAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OptApplyAll.CheckedChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Nothing happens on change. The record choice is stored on the layer when Apply runs.
    ''' </summary>
    Private Sub OptApplyDefinitionQuery_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OptApplyDefinitionQuery.CheckedChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Nothing happens on change. The record choice is stored on the layer when Apply runs.
    ''' </summary>
    Private Sub OptApplySelection_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OptApplySelection.CheckedChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Nothing happens on change. Apply reads the checkbox and stores it on the layer.
    ''' </summary>
    Private Sub chkOnlyUseVisibleExtentFeatures_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkOnlyUseVisibleExtentFeatures.CheckedChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Nothing happens on change. Apply reads the index and stores it on the layer.
    ''' </summary>
    Private Sub cmbExtentOption_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbExtentOption.SelectedIndexChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Nothing happens on change. Apply stores the value on the layer.
    ''' </summary>
    Private Sub chkDoNotAutoRefreshLegend_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDoNotAutoRefreshLegend.CheckedChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Nothing happens on change. Apply reads the checkbox and stores it on the layer.
    ''' </summary>
    Private Sub ChkAllOtherValues_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkAllOtherValues.CheckedChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Nothing happens here. The registry write for this option is in
    ''' chkWrapLabels_CheckStateChanged.
    ''' </summary>
    Private Sub chkWrapLabels_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkWrapLabels.CheckedChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Nothing happens here. The registry write is in ChkAutoRefreshWarning_CheckStateChanged.
    ''' </summary>
    Private Sub ChkAutoRefreshWarning_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkAutoRefreshWarning.CheckedChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Nothing happens here. The registry write is in ChkDisplaySkippedWarning_CheckStateChanged.
    ''' </summary>
    Private Sub ChkDisplaySkippedWarning_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkDisplaySkippedWarning.CheckedChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Nothing happens here. The tab change and registry write are in
    ''' chkShowIntroduction_CheckStateChanged.
    ''' </summary>
    Private Sub chkShowIntroduction_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowIntroduction.CheckedChanged
        If m_bInitializing Then Exit Sub

    End Sub

    ''' <summary>
    ''' Shows or hides the introduction tab at once and saves the choice to the registry for the
    ''' next load.
    ''' </summary>
    Private Sub chkShowIntroduction_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowIntroduction.CheckStateChanged
        If m_bInitializing Then Exit Sub

        On Error GoTo psError
        Dim sValue As String

        If chkShowIntroduction.CheckState = CheckState.Unchecked Then
            sValue = "FALSE"
            ' Hiding removes the page by its key, and showing inserts the page captured in Load
            ' back at the front.
            SSTab1.TabPages.RemoveByKey("TabPageIntroduction")
        Else
            sValue = "TRUE"
            SSTab1.TabPages.Insert(0, m_TabPageIntroduction)
        End If

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim KeyParent As Microsoft.Win32.RegistryKey
        KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
        regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler", True)  'Get Sub Key
        If Not regKey Is Nothing Then
            regKey.SetValue("Show Introduction Tab", sValue)
        Else
            MsgBox("Error attempting to find saved settings!  Please reinstall the Legend Symbol Labeler!", MsgBoxStyle.Critical, "Unable to Save Settings")
        End If
        Exit Sub

psError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Attempting To Save Settings")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Writes every quick pick in the combo to a text file as a name line ending in a colon
    ''' followed by the stored expression. After the picks, the current expression is written as the
    ''' last line. With an empty combo it stops with a message.
    ''' </summary>
    Private Sub cmdExportQuickPicks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExportQuickPicks.Click
        Dim n As Object
        Dim sFile As String
        Dim sQuickPickName As String
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim KeyParent As Microsoft.Win32.RegistryKey
        Dim sQuickPick As String

        'Check for quick picks
        If CmbQuickPicks.Items.Count <= 0 Then
            MsgBox("No quick picks to save!", MsgBoxStyle.Exclamation, "Nothing to Save!")
            Exit Sub
        End If

        If Len(CommonDialog1Save.FileName) <= 0 Then
            CommonDialog1Save.FileName = "QuickPicks.txt"
        ElseIf Microsoft.VisualBasic.Right(CommonDialog1Save.FileName, 3) <> "txt" Then
            CommonDialog1Save.FileName = "QuickPicks.txt"
        End If

        CommonDialog1Save.Filter = "Text Document (*.txt)|*.txt|All files (*.*)|*.*"
        CommonDialog1Save.FileName = CommonDialog1Save.FileName 'sets the default file name
        CommonDialog1Save.FilterIndex = 1

        If CommonDialog1Save.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        sFile = CommonDialog1Save.FileName
        If Len(sFile) = 0 Then
            Exit Sub
        End If

        If Microsoft.VisualBasic.Right(sFile, 3) <> "txt" Then
            sFile = sFile & ".txt"
        End If

        ' Output mode replaces any existing file. Each PrintLine adds its own line end after the
        ' embedded vbCrLf, so a blank line follows each name and each expression.
        FileOpen(1, sFile, OpenMode.Output)
        For n = 0 To CmbQuickPicks.Items.Count - 1
            sQuickPickName = CmbQuickPicks.Items(n).ToString()

            KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
            regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler\QuickPicks", True)  'Get Sub Key
            ' Without the QuickPicks key no pick is written, but the file is still created.
            If regKey Is Nothing Then
            Else
                sQuickPick = regKey.GetValue(sQuickPickName)
                'Save to file
                PrintLine(1, sQuickPickName & ":" & vbCrLf)
                PrintLine(1, sQuickPick & vbCrLf)

            End If
        Next n
        PrintLine(1, TxtExpression.Text)
        FileClose(1)

        MsgBox("Quick Picks have been saved to: " & sFile, MsgBoxStyle.Information)

    End Sub

    ''' <summary>
    ''' Saves whether the post-apply auto-refresh warning is shown, as "TRUE" or "FALSE", and Apply
    ''' checks the box before showing it.
    ''' </summary>
    Private Sub ChkAutoRefreshWarning_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkAutoRefreshWarning.CheckStateChanged
        If m_bInitializing Then Exit Sub

        On Error GoTo psError
        Dim sValue As String

        If ChkAutoRefreshWarning.CheckState = CheckState.Unchecked Then
            sValue = "FALSE"
        Else
            sValue = "TRUE"
        End If

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim KeyParent As Microsoft.Win32.RegistryKey
        KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
        regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler", True)  'Get Sub Key
        If Not regKey Is Nothing Then
            regKey.SetValue("Show Auto Refresh Message", sValue)
        Else
            MsgBox("Error attempting to find saved settings!  Please reinstall the Legend Symbol Labeler!", MsgBoxStyle.Critical, "Unable to Save Settings")
        End If
        Exit Sub

psError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Attempting To Save Settings")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Saves whether the skipped-symbols warning is shown, as "TRUE" or "FALSE", and Apply checks
    ''' the box before showing it.
    ''' </summary>
    Private Sub ChkDisplaySkippedWarning_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkDisplaySkippedWarning.CheckStateChanged
        If m_bInitializing Then Exit Sub

        On Error GoTo psError
        Dim sValue As String

        If ChkDisplaySkippedWarning.CheckState = CheckState.Unchecked Then
            sValue = "FALSE"
        Else
            sValue = "TRUE"
        End If

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim KeyParent As Microsoft.Win32.RegistryKey
        KeyParent = Microsoft.Win32.Registry.CurrentUser  'Get Parent Key
        regKey = KeyParent.OpenSubKey("Software\SelriNex\LegendSymbolLabeler", True)  'Get Sub Key
        If Not regKey Is Nothing Then
            regKey.SetValue("Show Skipped Items Message", sValue)
        Else
            MsgBox("Error attempting to find saved settings!  Please reinstall the Legend Symbol Labeler!", MsgBoxStyle.Critical, "Unable to Save Settings")
        End If
        Exit Sub

psError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Attempting To Save Settings")
        Exit Sub

    End Sub
End Class
