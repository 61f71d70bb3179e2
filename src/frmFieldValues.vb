' Lists the values of one field of the layer selected in the ArcMap table of contents. It can show
' them fifty rows at a time or all at once, and for the names $$Label and $$Value it shows the
' labels or values of the layer's renderer classes. Callers set Application, msFieldName and the
' two option flags before showing the form, and Load then takes the document from the application
' and fills the first page. TxtCurrentRecord holds how many rows earlier pages have used, and each
' page runs the search again from the start and skips that many rows. Option Compare Text makes
' every Select Case on msFieldName ignore case.
Option Compare Text
Option Explicit On

#Region " Imports statements "
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports Microsoft.VisualBasic.Compatibility
#End Region

Friend Class FrmFieldValues
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' When True, rows come from the layer's current selection and mbOptApplyDefinitionQuery is not
    ''' consulted.
    ''' </summary>
    Public mbOptApplySelection As Boolean = False
    Public mbOptApplyDefinitionQuery As Boolean = False
    ''' <summary>
    ''' Either a field name of the layer's table or one of the names $$Label or $$Value, which read
    ''' from the renderer instead of the table.
    ''' </summary>
    Public msFieldName As String = ""
    Private m_pApp As IApplication
    Private m_pDoc As IMxDocument

    ''' <summary>
    ''' Must be set before the form loads, because Load reads the document through m_pApp.
    ''' </summary>
    Public WriteOnly Property Application() As ESRI.ArcGIS.Framework.IApplication
        Set(ByVal Value As ESRI.ArcGIS.Framework.IApplication)
            m_pApp = Value
        End Set
    End Property

    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdCancel.Click
        ' Resetting the counter makes the next load start again from the first row.
        TxtCurrentRecord.Text = "0"
        Me.lstFieldValues.Items.Clear()
        Me.Hide()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Lists every matching row from the first one, replacing any paged content, and then disables
    ''' both buttons since nothing remains to fetch.
    ''' </summary>
    Private Sub CmdShowAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdShowAll.Click
        On Error GoTo ErrorHandler

        Dim pActiveView As IActiveView = m_pDoc.ActiveView
        Dim pCV As IContentsView = m_pDoc.CurrentContentsView
        Dim pFLayer As IFeatureLayer
        ' Expects the selected table of contents item to be a feature layer; any other item makes
        ' the conversion fail and control jumps to ErrorHandler.
        Dim pGFLayer As IGeoFeatureLayer = pCV.SelectedItem
        pFLayer = pGFLayer
        Dim pFLyrDef As IFeatureLayerDefinition = pFLayer
        Dim pFeatClass As IFeatureClass = pGFLayer.FeatureClass
        Dim pTable As ITable = pFeatClass
        Dim lFieldIndex As Short
        Dim iCount As Integer = Me.TxtCurrentRecord.Text
        Dim pCursor As ICursor
        Dim pQF As IQueryFilter

        pQF = New QueryFilter

        Select Case Me.msFieldName
            ' Renderer names have no table field, so Show All does nothing for them.
            Case "$$Label", "$$Value"
            Case Else
                ' FindField returns -1 when the name is absent, and reading that index raises an
                ' error that goes to ErrorHandler.
                lFieldIndex = pTable.FindField(CStr(Me.msFieldName))

                'The mbOptApplySelection value gets set when a user specifies the range of values for a field.
                'It is used to determine whether layer's selection (TRUE) or definition query is applied to new RANGE of values.
                If mbOptApplySelection = True Then
                    Dim pSelection As IFeatureSelection = pFLayer
                    ' A Nothing filter returns every selected feature, and the cursor comes back
                    ' through the last argument.
                    pSelection.SelectionSet.Search(Nothing, True, pCursor)
                Else 'The definition query is applied
                    If mbOptApplyDefinitionQuery = True Then
                        'Case 3 - mbOptApplyDefinitionQuery = TRUE (the Definition Query radio button IS checked on the Range form)
                        '    The where clause from the Definition Query, if any, is applied to all rows.
                        pQF.WhereClause = pFLyrDef.DefinitionExpression
                    Else
                        'Case 4 - mbOptApplySelection = FALSE AND mbOptApplyDefinitionQuery=FALSE (includes possibility that all three radio buttons are UNCHECKED.)
                        '    No QF.WhereClause is set so ALL rows in the tableare searched.
                        pQF.WhereClause = ""
                    End If
                    pCursor = pTable.Search(pQF, True)
                End If

                ' Clearing first stops rows already shown by paging from being listed twice.
                Me.lstFieldValues.Items.Clear()
                Dim pRow As IRow = pCursor.NextRow
                While Not pRow Is Nothing
                    Dim strValue = pRow.Value(lFieldIndex)
                    Me.lstFieldValues.Items.Add(strValue)
                    pRow = pCursor.NextRow
                End While
                Me.CmdShowNext50.Enabled = False
                Me.CmdShowAll.Enabled = False
        End Select

        pQF = Nothing

        Exit Sub
ErrorHandler:
        Dim strMessage As Object
        ' The error description is joined with Erl and shown in the critical message box below.
        strMessage = Err.Description & " " & Erl()
        If strMessage = "" Then
            strMessage = "Unknown Error in ShowAllValues!"
        End If
        MsgBox(strMessage, MsgBoxStyle.Critical, "Invalid Expression!")
    End Sub

    Private Sub FrmFieldValues_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' The document reference is taken here rather than in the constructor, because Application
        ' is assigned after construction.
        Me.m_pDoc = m_pApp.Document
        TxtCurrentRecord.Text = "0"
        ' Calls the paging handler directly so that the first fifty values appear when the form
        ' opens.
        CmdShowNext50_Click(CmdShowNext50, New System.EventArgs)
    End Sub

    Private Sub FrmFieldValues_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Drops the document reference taken in Load.
        Me.m_pDoc = Nothing
    End Sub

    Private Sub CmdShowNext50_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdShowNext50.Click
        Try
            Dim iClass As Integer
            Dim i As Integer
            Dim pActiveView As IActiveView
            Dim pAttribTable As IAttributeTable
            Dim pClassBrRend As IClassBreaksRenderer
            Dim pCV As IContentsView
            Dim lLoopLimit As Integer
            Dim pCursor As ICursor
            Dim pFeatClass As IFeatureClass
            Dim pFLayer As IFeatureLayer
            Dim pFLyrDef As IFeatureLayerDefinition
            Dim pFSelection As IFeatureSelection
            Dim pField As IField
            Dim plFieldIndex As Short
            Dim pObj As Object
            Dim pObjValue As String
            Dim pGFLayer As IGeoFeatureLayer
            Dim pQF As IQueryFilter
            Dim pSimpleRend As ISimpleRenderer
            Dim pRow As IRow
            Dim pRowCount As Integer
            Dim lRecLimit As Integer
            Dim pTable As ITable
            Dim pUVRend As IUniqueValueRenderer
            Dim lValue As Integer

            pActiveView = Me.m_pDoc.ActiveView
            pCV = Me.m_pDoc.CurrentContentsView
            pGFLayer = pCV.SelectedItem
            pFLayer = pGFLayer
            pFLyrDef = pFLayer
            pFeatClass = pGFLayer.FeatureClass
            pTable = pFeatClass

            ' Because of Option Compare Text, these upper-case cases also match "$$Label" and
            ' "$$Value", and so do the mixed-case inner cases below.
            Select Case Me.msFieldName
                Case "$$LABEL", "$$VALUE"
                    Me.lstFieldValues.Items.Clear()
                    ' A simple renderer has one class, so its single label is listed whether
                    ' $$Label or $$Value was asked for. If the renderer is none of the three
                    ' types, the list stays empty and the buttons keep their state.
                    If TypeOf pGFLayer.Renderer Is ISimpleRenderer Then
                        pSimpleRend = pGFLayer.Renderer
                        pObjValue = pSimpleRend.Label
                        Me.lstFieldValues.Items.Add(pObjValue)
                        Me.CmdShowNext50.Enabled = False
                        Me.CmdShowAll.Enabled = False
                    ElseIf TypeOf pGFLayer.Renderer Is IUniqueValueRenderer Then
                        pUVRend = pGFLayer.Renderer
                        For lValue = 0 To pUVRend.ValueCount - 1
                            Select Case Me.msFieldName
                                Case "$$Value"
                                    pObjValue = pUVRend.Value(lValue)
                                    Me.lstFieldValues.Items.Add(pObjValue)
                                Case "$$Label"
                                    ' Unique-value labels are looked up by the value string, not
                                    ' by index.
                                    pObjValue = pUVRend.Label(pUVRend.Value(lValue))
                                    Me.lstFieldValues.Items.Add(pObjValue)
                            End Select
                        Next lValue
                        Me.CmdShowNext50.Enabled = False
                        Me.CmdShowAll.Enabled = False
                    ElseIf TypeOf pGFLayer.Renderer Is IClassBreaksRenderer Then
                        pClassBrRend = pGFLayer.Renderer
                        For iClass = 0 To pClassBrRend.BreakCount - 1
                            Select Case Me.msFieldName
                                Case "$$Value"
                                    ' Each break is the upper bound of its class, stored here as a
                                    ' string.
                                    pObjValue = pClassBrRend.Break(iClass)
                                    Me.lstFieldValues.Items.Add(pObjValue)
                                Case "$$Label"
                                    pObjValue = pClassBrRend.Label(iClass)
                                    Me.lstFieldValues.Items.Add(pObjValue)
                            End Select
                        Next iClass
                        Me.CmdShowNext50.Enabled = False
                        Me.CmdShowAll.Enabled = False
                    End If
                Case Else
                    plFieldIndex = pTable.FindField(CStr(Me.msFieldName))
                    ' This is the number of rows that earlier pages have already used; it is 0 on
                    ' the first page.
                    pRowCount = CInt(Me.TxtCurrentRecord.Text)
                    pQF = New QueryFilter
                    If mbOptApplySelection = True Then
                        pFSelection = pFLayer
                        pFSelection.SelectionSet.Search(Nothing, True, pCursor)
                    Else 'The definition query is applied
                        If mbOptApplyDefinitionQuery = True Then
                            'Select Case 3 - mbOptApplyDefinitionQuery = TRUE (the Definition Query radio button IS checked on the Range form)
                            '    The where clause from the Definition Query, if any, is applied to all rows.
                            pQF.WhereClause = pFLyrDef.DefinitionExpression
                        Else
                            'Case 4 - mbOptApplySelection = FALSE AND mbOptApplyDefinitionQuery=FALSE (includes possibility that all three radio buttons are UNCHECKED.)
                            '    No QF.WhereClause is set so ALL rows in the tableare searched.
                            pQF.WhereClause = ""
                        End If
                        pCursor = pTable.Search(pQF, True)
                    End If

                    ' For example, if pRowCount is 50, then lRecLimit is 100, rows 51 to 100 are
                    ' added and the loop stops at row 100. With only 70 rows, rows 51 to 70 are
                    ' added and i ends at 70.
                    lRecLimit = pRowCount + 50
                    pRow = pCursor.NextRow
                    i = 0

                    Do While Not pRow Is Nothing
                        i = i + 1
                        If i > pRowCount And i <= lRecLimit Then
                            pObj = pRow.Value(plFieldIndex)
                            Me.lstFieldValues.Items.Add(pObj)
                        End If
                        ' Stopping at the limit leaves pRow holding the last added row, not
                        ' Nothing.
                        If i >= lRecLimit Then Exit Do
                        pRow = pCursor.NextRow
                    Loop

                    ' Stores how far this page got, so the next click skips that many rows.
                    Me.TxtCurrentRecord.Text = CStr(i)

                    ' The buttons are disabled only when the cursor ran out before reaching the
                    ' limit. A page that ends exactly on the last row leaves them enabled until
                    ' the next click finds no rows.
                    If pRow Is Nothing Then
                        Me.CmdShowNext50.Enabled = False
                        Me.CmdShowAll.Enabled = False
                    Else
                        Me.CmdShowNext50.Enabled = True
                        Me.CmdShowAll.Enabled = True
                    End If

                    pQF = Nothing
            End Select
        Catch ex As Exception
            ' Any failure, such as a missing layer or field, is reported in a dialog, and the list
            ' keeps whatever it held before the error.
            FENDEVEXExceptionHandler.HandledExceptionManager.ShowDialog("An error has occured while attempting to show field values" & vbCrLf, "", "", ex, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, FENDEVEXExceptionHandler.HandledExceptionManager.UserErrorDefaultButton.Button1)
        End Try

    End Sub
End Class
