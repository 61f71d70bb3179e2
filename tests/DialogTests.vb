Imports DrasaRa
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports Microsoft.Win32

''' <summary>The Legend Symbol Labeler dialog, opened as a click on the command opens it.</summary>
Public Class DialogTests
    ''' <summary>
    ''' Per-user key holding the tool's options, with a QuickPicks subkey that the quick-pick test
    ''' reads back. The constructor deletes the whole tree, passing False so that a missing key is
    ''' not an error.
    ''' </summary>
    Private Const OptionsKey As String = "Software\SelriNex\LegendSymbolLabeler"
    Private S As New Session

    ''' <summary>
    ''' xUnit builds a new instance for every test, so this wipe runs before each one.
    ''' RegisterFunction is then called with the command's type before any command is created.
    ''' </summary>
    Public Sub New()
        ' Each test starts from a fresh install's tool options.
        Registry.CurrentUser.DeleteSubKeyTree(OptionsKey, False)
        LegendLabeler.RegisterFunction(GetType(LegendLabeler))
    End Sub

    ''' <summary>Selects the layer and clicks the command; the dialog and each window opened after it get the next action.</summary>
    Private Sub Run(ByVal layerName As String, ByVal dialog As Action(Of FrmLegendLabeler), ByVal ParamArray more As Action(Of Form)())
        ' A Nothing layer name leaves nothing selected instead of looking a layer up.
        S.Doc.CurrentContentsView.SelectedItem = If(layerName Is Nothing, Nothing, S.Layer(layerName))
        Dim command As New LegendLabeler
        command.OnCreate(S.App)
        ' The FrmLegendLabeler action is wrapped in a cast to Action(Of Form) and put ahead of the
        ' extra actions, so Answer gets one array in window order. The answers are queued before
        ' OnClick because the windows open during that call.
        Dialogs.Answer({CType(Sub(f As Form) dialog(CType(f, FrmLegendLabeler)), Action(Of Form))}.Concat(more).ToArray())
        command.OnClick()
    End Sub

    ''' <summary>
    ''' Reads the named value from the last IPropertySet in the layer's Extensions. OfType skips
    ''' other extension types, and Last throws if the layer has no property set at all.
    ''' </summary>
    Private Shared Function SavedValue(ByVal layer As FeatureLayer, ByVal name As String) As Object
        Return layer.Extensions.OfType(Of IPropertySet)().Last().GetProperty(name)
    End Function

    ''' <summary>
    ''' A layer with saved settings opens the dialog with them: the recordset option SELECTIONSET
    ''' becomes a checked, enabled selection option, and the extent option saved as the text "1"
    ''' becomes combo index 1. The two False flags become unchecked wrap and all-other-values boxes.
    ''' </summary>
    <Fact>
    Public Sub OpensWithTheFieldsAndTheLayersSavedExpressionAndOptions()
        ' SaveOnLayer is called with the layer name and then names and values in alternating
        ' pairs.
        S.SaveOnLayer("Simple", "SelriNexLegendLabelExpression", "[ACRES].Sum", "SelriNexLegendLabelRecordsetOption", "SELECTIONSET",
                    "SelriNexLegendLabelExtentOption", "1", "SelriNexLegendLabelWrapLabelOption", False, "SelriNexLegendLabelUpdateAllOtherValues", False)
        Dim fields As String() = Nothing, expression As String = Nothing, selection, buttons As Boolean, extent As Integer, wrap As CheckState, others As CheckState
        ' Control states are copied into locals inside the callback and asserted after Run
        ' returns. Cancel is clicked last so that the dialog closes and OnClick can finish.
        Run("Simple", Sub(d)
                          fields = d.LstLabelFields.Items.Cast(Of String)().ToArray()
                          expression = d.TxtExpression.Text
                          buttons = {d.CmdApply, d.CmdOK, d.CmdVerifyExpression, d.CmdSaveExpression, d.CmdSaveQuickPick}.All(Function(b) b.Enabled)
                          selection = d.OptApplySelection.Enabled AndAlso d.OptApplySelection.Checked
                          extent = d.cmbExtentOption.SelectedIndex
                          wrap = d.chkWrapLabels.CheckState
                          others = d.ChkAllOtherValues.CheckState
                          d.CmdCancel.PerformClick()
                      End Sub)
        ' The two $$ entries lead the list, ahead of the layer's fields in the asserted order.
        Assert.Equal({"$$LABEL", "$$VALUE", "OBJECTID", "USE", "DESCRIPT", "ACRES", "OWNER_ID", "BUILT"}, fields)
        Assert.Equal("[ACRES].Sum", expression)
        Assert.True(buttons)
        Assert.True(selection)
        Assert.Equal(1, extent)
        Assert.Equal(CheckState.Unchecked, wrap)
        Assert.Equal(CheckState.Unchecked, others)
        Run("Unique", Sub(d)
                          selection = d.OptApplySelection.Enabled
                          d.CmdCancel.PerformClick()
                      End Sub)
        Assert.False(selection)
    End Sub

    ''' <summary>
    ''' Run is bypassed here because it casts the first window to FrmLegendLabeler, and these clicks
    ''' show only a message box each. The first has no layer selected and the second has a dot
    ''' density layer selected, and each is answered with OK.
    ''' </summary>
    <Fact>
    Public Sub ClickNamesWhatIsMissing()
        S.Doc.CurrentContentsView.SelectedItem = Nothing
        Dim command As New LegendLabeler
        command.OnCreate(S.App)
        Dialogs.Answer(Click("OK"))
        command.OnClick()
        ' Single after each OnClick requires that click to have shown exactly one captioned
        ' window.
        Dim first As String = Dialogs.Captions.Single()
        S.Doc.CurrentContentsView.SelectedItem = S.Layer("DotDensity")
        Dialogs.Answer(Click("OK"))
        command.OnClick()
        Assert.Equal({"Select Feature Layer", "Unsupported Legend Type"}, {first, Dialogs.Captions.Single()})
    End Sub

    ''' <summary>
    ''' Worked trace: with nothing selected, Add Field and Show Type open no window. Adding ACRES
    ''' opens the chooser for a numeric field, where .Sum is picked, and adding USE opens the
    ''' shorter text-field chooser, which is cancelled. Appending .UCase at the caret then gives
    ''' "[ACRES].Sum.UCase".
    ''' </summary>
    <Fact>
    Public Sub AddingFieldsAndFormattingStatementsComposesTheExpression()
        Dim numberChoices As String() = Nothing, textChoices As String() = Nothing, description As String = Nothing, expression As String = Nothing
        Dim chooseSum As Action(Of Form) = Sub(f)
                                              ' The chooser's first ListBox holds the statements.
                                              ' Click returns an Action(Of Form), so it is invoked
                                              ' on f after the pick.
                                              Dim list As ListBox = AllControls(f).OfType(Of ListBox)().First()
                                              numberChoices = list.Items.Cast(Of String)().ToArray()
                                              list.SelectedItem = ".Sum"
                                              Click("OK")(f)
                                          End Sub
        Dim cancel As Action(Of Form) = Sub(f)
                                            textChoices = AllControls(f).OfType(Of ListBox)().First().Items.Cast(Of String)().ToArray()
                                            Click("Cancel")(f)
                                        End Sub
        Run("Simple", Sub(d)
                          ' Clearing the selection makes the next two clicks act with no field
                          ' chosen. If either opened a window, it would consume chooseSum and
                          ' every later answer would shift by one.
                          d.LstLabelFields.ClearSelected()
                          d.CmdAddField.PerformClick()
                          d.CmdShowType.PerformClick()
                          d.LstLabelFields.SelectedItem = "ACRES"
                          d.CmdAddField.PerformClick()
                          d.LstLabelFields.SelectedItem = "USE"
                          d.CmdAddField.PerformClick()
                          d.CmbFormattingStatements.SelectedItem = ".UCase"
                          description = d.lblFormatDescription.Text
                          ' Putting the caret at the end makes the formatting statement land after
                          ' .Sum rather than wherever the caret was left.
                          d.TxtExpression.Select(d.TxtExpression.TextLength, 0)
                          d.CmdAddFormattingStatement.PerformClick()
                          expression = d.TxtExpression.Text
                          d.CmdCancel.PerformClick()
                      End Sub, chooseSum, cancel)
        Assert.Equal({".Average", ".Count", ".First", ".Last", ".Maximum", ".Minimum", ".StdDev", ".Sum"}, numberChoices)
        ' A text field offers only the three statements it shares with numbers, and the cancelled
        ' USE chooser adds nothing to the expression.
        Assert.Equal({".Count", ".First", ".Last"}, textChoices)
        Assert.StartsWith(".UCase: Sets all characters to upper case.", description)
        Assert.Equal("[ACRES].Sum.UCase", expression)
    End Sub

    ''' <summary>
    ''' Show Type on field N answers with one message box titled by the layer. Show Values then
    ''' opens FrmFieldValues, whose list grows by up to 50 values per Show Next 50 click.
    ''' </summary>
    <Fact>
    Public Sub FieldInfoAndShowValuesDescribeTheField()
        Dim pages As New List(Of String())
        Dim showValues As Action(Of Form) = Sub(f)
                                                Dim values As FrmFieldValues = CType(f, FrmFieldValues)
                                                pages.Add(values.lstFieldValues.Items.Cast(Of Object)().Select(Function(v) CStr(v)).ToArray())
                                                values.CmdShowNext50.PerformClick()
                                                pages.Add(values.lstFieldValues.Items.Cast(Of Object)().Select(Function(v) CStr(v)).ToArray())
                                                values.CmdShowAll.PerformClick()
                                                pages.Add(values.lstFieldValues.Items.Cast(Of Object)().Select(Function(v) CStr(v)).ToArray())
                                                values.CmdCancel.PerformClick()
                                            End Sub
        Run("Many", Sub(d)
                        d.LstLabelFields.SelectedItem = "N"
                        d.CmdShowType.PerformClick()
                        d.CmdShowValues.PerformClick()
                        d.CmdCancel.PerformClick()
                    End Sub, Click("OK"), showValues)
        ' Captions starts with the main dialog's own caption, so the field box sits at index 1.
        ' Messages holds only the message-box text.
        Assert.Equal("LAYER: Many", Dialogs.Captions(1))
        Assert.Contains("NAME: N" & vbCrLf & "ALIAS: N" & vbCrLf & "TYPE: esriFieldTypeInteger" & vbCrLf & "LENGTH: 4", Dialogs.Messages.Single())
        ' Values 1 to 50 fill the first page. Show Next 50 adds to the list rather than replacing
        ' it and reaches 60, because only 10 values remain, and Show All gives the same 60.
        Assert.Equal(Enumerable.Range(1, 50).Select(Function(i) CStr(i)), pages(0))
        Assert.Equal(60, pages(1).Length)
        Assert.Equal(60, pages(2).Length)
    End Sub

    ''' <summary>
    ''' With the selection option checked, USE values come only from the selected features, RES and
    ''' COM. On the Breaks layer, $$LABEL lists the class labels and $$VALUE each class's upper
    ''' break, so the class "1.5 - 3" yields 3.
    ''' </summary>
    <Fact>
    Public Sub ShowValuesListsTheSelectionOrTheLegend()
        Dim lists As New List(Of String())
        Dim keep As Action(Of Form) = Sub(f)
                                          lists.Add(CType(f, FrmFieldValues).lstFieldValues.Items.Cast(Of Object)().Select(Function(v) CStr(v)).ToArray())
                                          CType(f, FrmFieldValues).CmdCancel.PerformClick()
                                      End Sub
        Run("Simple", Sub(d)
                          d.OptApplySelection.Checked = True
                          d.LstLabelFields.SelectedItem = "USE"
                          d.CmdShowValues.PerformClick()
                          d.CmdCancel.PerformClick()
                      End Sub, keep)
        ' Each Show Values click opens its own FrmFieldValues, so keep is queued once per click.
        Run("Breaks", Sub(d)
                          d.LstLabelFields.SelectedItem = "$$LABEL"
                          d.CmdShowValues.PerformClick()
                          d.LstLabelFields.SelectedItem = "$$VALUE"
                          d.CmdShowValues.PerformClick()
                          d.CmdCancel.PerformClick()
                      End Sub, keep, keep)
        Assert.Equal({"RES", "COM"}, lists(0))
        Assert.Equal({"1.5 - 3", "3 - 6", "6 - 15"}, lists(1))
        Assert.Equal({"3", "6", "15"}, lists(2))
    End Sub

    ''' <summary>
    ''' Detailed verify of "[ACRES].Sum ac" gives the layer's acreage sum, 31.5, followed by the
    ''' literal text. The message then lists the instructions, starting with PUT FIELD:ACRES,Sum.
    ''' Dropping the close bracket yields the invalid box with its message, and Skip(1) leaves out
    ''' the dialog's own caption.
    ''' </summary>
    <Fact>
    Public Sub VerifyShowsTheSampleLabelOrTheError()
        Run("Simple", Sub(d)
                          d.TxtExpression.Text = "[ACRES].Sum ac"
                          d.ChkDetailedVerify.Checked = True
                          d.CmdVerifyExpression.PerformClick()
                          d.TxtExpression.Text = "[ACRES"
                          d.CmdVerifyExpression.PerformClick()
                          d.CmdCancel.PerformClick()
                      End Sub, Click("OK"), Click("OK"))
        Assert.Equal({"Valid Expression", "Invalid Expression!"}, Dialogs.Captions.Skip(1))
        Assert.StartsWith("SAMPLE LABEL: 31.5 ac" & vbCrLf & vbCrLf & "Labeling Instructions:" & vbCrLf & vbTab & "PUT" & vbTab & "FIELD:ACRES,Sum", Dialogs.Messages(0))
        Assert.Equal("Missing close bracket(""]"") on field name.", Dialogs.Messages(1))
    End Sub

    ''' <summary>
    ''' Worked labels: "$$VALUE [ACRES].Sum" on the Unique layer gives each class its value followed
    ''' by that class's acreage sum, such as AGR 12. Apply also saves the expression with recordset
    ''' option ALL, enables Reset, marks the document dirty, refreshes the contents view once and
    ''' resizes the legend frame.
    ''' </summary>
    <Fact>
    Public Sub ApplyLabelsTheLegendSavesTheOptionsAndRefreshes()
        Dim resetEnabled As Boolean
        Run("Unique", Sub(d)
                          d.TxtExpression.Text = "$$VALUE [ACRES].Sum"
                          d.CmdApply.PerformClick()
                          resetEnabled = d.CmdReset.Enabled
                          d.CmdCancel.PerformClick()
                      End Sub)
        Dim layer As FeatureLayer = S.Layer("Unique")
        Assert.Equal({"AGR 12", "COM 7.5", "IND 8", "RES 4"}, layer.LegendLabels())
        Assert.Equal("$$VALUE [ACRES].Sum", SavedValue(layer, "SelriNexLegendLabelExpression"))
        Assert.Equal("ALL", SavedValue(layer, "SelriNexLegendLabelRecordsetOption"))
        Assert.True(resetEnabled)
        Assert.True(S.Doc.Dirty)
        Assert.Equal(1, CType(S.Doc.CurrentContentsView, ESRI.ArcGIS.ArcMapUI.ContentsView).Refreshes)
        Dim frame As MapSurroundFrame = CType(S.Doc.PageLayout, PageLayout).Elements.OfType(Of MapSurroundFrame)().Single()
        Assert.Contains("AGR 12", CType(frame.MapSurround, Legend).Items)
        Dim bounds As ESRI.ArcGIS.Geometry.Envelope = CType(frame.Geometry, ESRI.ArcGIS.Geometry.Envelope)
        ' The legend frame's height must equal the item count times Legend.RowHeight, to six
        ' decimal places.
        Assert.Equal(CType(frame.MapSurround, Legend).Items.Count * Legend.RowHeight, bounds.YMax - bounds.YMin, 6)
    End Sub

    ''' <summary>
    ''' With both warnings enabled, OK shows the no-auto-refresh warning and then the
    ''' skipped-symbols one. On the Definition layer, three classes get bare sums and the skipped
    ''' class keeps its RES label.
    ''' </summary>
    <Fact>
    Public Sub ApplyWarnsOfSkippedSymbolsAndNoAutoRefreshWhenAsked()
        Run("Definition", Sub(d)
                              d.ChkAutoRefreshWarning.CheckState = CheckState.Checked
                              d.ChkDisplaySkippedWarning.CheckState = CheckState.Checked
                              d.TxtExpression.Text = "[ACRES].Sum"
                              d.CmdOK.PerformClick()
                          End Sub, Click("OK"), Click("OK"))
        Assert.Equal({"Labels Do Not Auto Refresh!", "Skipped Symbols!"}, Dialogs.Captions.Skip(1))
        Assert.Equal({"12", "7.5", "8", "RES"}, S.Layer("Definition").LegendLabels())
    End Sub

    ''' <summary>
    ''' Each row gives a map document, an extent-option index and the OBJECTID count expected when
    ''' only features in view are used. The Simple layer's legend holds one label here, so the count
    ''' is compared as the only string in it.
    ''' </summary>
    <Theory>
    <InlineData("test.map", 0, "6")>
    <InlineData("test.map", 1, "5")>
    <InlineData("test.map", 2, "4")>
    <InlineData("test.map", 3, "1")>
    <InlineData("rotated.map", 0, "5")>
    <InlineData("rotated.map", 1, "2")>
    <InlineData("rotated.map", 2, "5")>
    Public Sub ExtentOptionsCountOnlyTheFeaturesInTheFrameOrIndexPolygon(ByVal document As String, ByVal extentOption As Integer, ByVal count As String)
        ' The session is replaced before Run so that the command works on the chosen document.
        S = New Session(document)
        Run("Simple", Sub(d)
                          d.TxtExpression.Text = "[OBJECTID].Count"
                          d.chkOnlyUseVisibleExtentFeatures.Checked = True
                          d.cmbExtentOption.SelectedIndex = extentOption
                          d.CmdOK.PerformClick()
                      End Sub)
        Assert.Equal({count}, S.Layer("Simple").LegendLabels())
    End Sub

    ''' <summary>
    ''' Reset brings back both the labels the dialog opened with (the plain class values) and the
    ''' saved "[USE].Count", undoing the Apply of "[ACRES].Sum". The saved expression alone had not
    ''' relabelled the legend when the dialog opened.
    ''' </summary>
    <Fact>
    Public Sub ResetPutsBackTheLabelsAndTheExpressionTheDialogOpenedWith()
        S.SaveOnLayer("Unique", "SelriNexLegendLabelExpression", "[USE].Count")
        Run("Unique", Sub(d)
                          d.TxtExpression.Text = "[ACRES].Sum"
                          d.CmdApply.PerformClick()
                          d.CmdReset.PerformClick()
                          d.CmdCancel.PerformClick()
                      End Sub)
        Assert.Equal({"AGR", "COM", "IND", "RES"}, S.Layer("Unique").LegendLabels())
        Assert.Equal("[USE].Count", SavedValue(S.Layer("Unique"), "SelriNexLegendLabelExpression"))
    End Sub

    ''' <summary>
    ''' Windows are answered in order: the save file dialog, the saved-path message and the open
    ''' file dialog. All three point at one temp file named by a new GUID, so separate runs do not
    ''' share it.
    ''' </summary>
    <Fact>
    Public Sub ExpressionIsSavedToAndLoadedFromATextFile()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        Dim loaded As String = Nothing
        Run("Simple", Sub(d)
                          d.TxtExpression.Text = "[ACRES].Sum acres"
                          d.CmdSaveExpression.PerformClick()
                          d.TxtExpression.Text = ""
                          d.CmdLoadExpression.PerformClick()
                          loaded = d.TxtExpression.Text
                          d.CmdCancel.PerformClick()
                      End Sub, ChooseFile(path), Click("OK"), ChooseFile(path))
        Assert.Equal("Expression has been saved to: " & path, Dialogs.Messages.Single())
        ' TrimEnd allows for trailing whitespace or line ends after the loaded text.
        Assert.Equal("[ACRES].Sum acres", loaded.TrimEnd())
    End Sub

    ''' <summary>
    ''' Five windows come in order: the name prompt typed as Acres, Yes to overwriting the edited
    ''' text when the pick is chosen, the export file, the export confirmation, and Yes to deleting
    ''' the pick.
    ''' </summary>
    <Fact>
    Public Sub QuickPicksAreSavedPickedExportedAndDeleted()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
        Dim picked As String = Nothing, afterDelete As Integer
        Run("Simple", Sub(d)
                          d.TxtExpression.Text = "[ACRES].Sum"
                          d.CmdSaveQuickPick.PerformClick()
                          d.TxtExpression.Text = "other"
                          d.CmbQuickPicks.SelectedItem = "Acres"
                          picked = d.TxtExpression.Text
                          d.SSTab1.SelectedTab = d.TabPageToolOptions
                          d.cmdExportQuickPicks.PerformClick()
                          d.SSTab1.SelectedTab = d.TabPageExpression
                          d.CmdDeleteQuickPick.PerformClick()
                          afterDelete = d.CmbQuickPicks.Items.Count
                          d.CmdCancel.PerformClick()
                      End Sub, Type("Acres"), Click("Yes"), ChooseFile(path), Click("OK"), Click("Yes"))
        ' Captions are filtered so that only the quick-pick and overwrite prompts are compared, in
        ' that order.
        Assert.Equal({"Save Quick Pick", "Overwrite Expression?", "Delete Quick Pick?"}, Dialogs.Captions.Where(Function(c) c.Contains("Quick Pick") OrElse c.Contains("Overwrite")))
        Assert.Equal("[ACRES].Sum", picked)
        Assert.StartsWith("Acres:", IO.File.ReadAllText(path))
        Assert.Contains("[ACRES].Sum", IO.File.ReadAllText(path))
        Assert.Equal(0, afterDelete)
        ' The delete must reach the registry: the QuickPicks subkey still exists, since GetValue
        ' is called on it, but its Acres value is gone.
        Assert.Null(Registry.CurrentUser.OpenSubKey(OptionsKey & "\QuickPicks").GetValue("Acres"))
    End Sub

    ''' <summary>
    ''' Options changed and then cancelled still come back on the next opening, so they are kept
    ''' without Apply or OK. Unchecking the introduction leaves one tab fewer, which is why the two
    ''' counts differ by exactly 1.
    ''' </summary>
    <Fact>
    Public Sub ToolOptionsAreKeptForTheUserAndReadBack()
        Dim tabs As Integer, refreshWarning, skippedWarning, wrap As CheckState, length As String = Nothing
        Run("Simple", Sub(d)
                          tabs = d.SSTab1.TabPages.Count
                          d.SSTab1.SelectedTab = d.TabPageToolOptions
                          d.chkShowIntroduction.CheckState = CheckState.Unchecked
                          d.ChkAutoRefreshWarning.CheckState = CheckState.Checked
                          d.ChkDisplaySkippedWarning.CheckState = CheckState.Checked
                          d.chkWrapLabels.CheckState = CheckState.Unchecked
                          d.txtWrapLength.Text = "30"
                          d.CmdCancel.PerformClick()
                      End Sub)
        Run("Simple", Sub(d)
                          tabs -= d.SSTab1.TabPages.Count
                          refreshWarning = d.ChkAutoRefreshWarning.CheckState
                          skippedWarning = d.ChkDisplaySkippedWarning.CheckState
                          wrap = d.chkWrapLabels.CheckState
                          length = d.txtWrapLength.Text
                          d.CmdCancel.PerformClick()
                      End Sub)
        Assert.Equal(1, tabs)
        Assert.Equal({CheckState.Checked, CheckState.Checked, CheckState.Unchecked}, {refreshWarning, skippedWarning, wrap})
        Assert.Equal("30", length)
    End Sub

    ''' <summary>
    ''' Clear Layer asks for confirmation, and Yes removes every extension from the layer, not only
    ''' the expression value.
    ''' </summary>
    <Fact>
    Public Sub ClearingTheLayersSettingsRemovesThem()
        S.SaveOnLayer("Simple", "SelriNexLegendLabelExpression", "[ACRES].Sum")
        Run("Simple", Sub(d)
                          d.SSTab1.SelectedTab = d.TabPageToolOptions
                          d.cmdClearLayer.PerformClick()
                          d.CmdCancel.PerformClick()
                      End Sub, Click("Yes"))
        Assert.Equal("Remove Label Expression Properties?", Dialogs.Captions(1))
        Assert.Empty(S.Layer("Simple").Extensions)
    End Sub

    ''' <summary>
    ''' The delete command asks first: No leaves the property set in place and Yes removes it. With
    ''' nothing selected, it only names what is missing, and one caption each time shows that no
    ''' dialog form opens.
    ''' </summary>
    <Fact>
    Public Sub DeleteCommandAsksThenRemovesTheSavedProperties()
        Dim command As New DeleteLegendLabelerProperties
        command.OnCreate(S.App)
        S.SaveOnLayer("Simple", "SelriNexLegendLabelExpression", "[ACRES].Sum")
        S.Doc.CurrentContentsView.SelectedItem = S.Layer("Simple")
        Dialogs.Answer(Click("No"))
        command.OnClick()
        Assert.Single(S.Layer("Simple").Extensions)
        Dialogs.Answer(Click("Yes"))
        command.OnClick()
        Assert.Equal({"Remove Legend Label Properties?"}, Dialogs.Captions)
        Assert.Empty(S.Layer("Simple").Extensions)
        S.Doc.CurrentContentsView.SelectedItem = Nothing
        Dialogs.Answer(Click("OK"))
        command.OnClick()
        Assert.Equal({"Select Feature Layer"}, Dialogs.Captions)
    End Sub

    ''' <summary>
    ''' Show runs the form's Load before its controls are counted. The control is only constructed
    ''' and must still have a background image and child controls, and Using disposes both.
    ''' </summary>
    <Fact>
    Public Sub StormDataFormatFormAndControlOpenWithTheirFields()
        Using form As New ControlForm
            form.Show()
            Assert.NotEmpty(AllControls(form))
        End Using
        Using control As New ControlGrp
            Assert.NotNull(control.BackgroundImage)
            Assert.NotEmpty(AllControls(control))
        End Using
    End Sub
End Class
