Imports DrasaRa
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Every test gets its own Session, because xUnit builds a new instance of the class for each test.
''' Labels written to a layer, and properties saved on it, therefore never carry over into the next
''' test.
''' </summary>
Public Class LabelerTests
    Private ReadOnly S As New Session

    ''' <summary>
    ''' The configure action runs before MakeLabels, so options set in it apply to that run. Each
    ''' step must return True, and a failing step shows the labeler's Message. The legend labels are
    ''' then read back from the layer.
    ''' </summary>
    Private Function Label(ByVal layerName As String, ByVal expression As String, Optional ByVal configure As Action(Of FENDEVEXLegendSymbolLabeler) = Nothing, Optional ByVal geometry As IGeometry = Nothing) As List(Of String)
        Dim labeler As New FENDEVEXLegendSymbolLabeler
        If configure IsNot Nothing Then configure(labeler)
        Dim layer As ILayer = S.Layer(layerName)
        Assert.True(labeler.MakeLabels(layer, expression, geometry), labeler.Message)
        Assert.True(labeler.SetLabels(layer), labeler.Message)
        Return S.Layer(layerName).LegendLabels()
    End Function

    <Fact>
    Public Sub SimpleLegendGetsEveryStatisticAndLabel()
        ' The sum 31.5 is formatted as 31.50. The first DESCRIPT is uppercased and cut to 6
        ' characters, and the last USE is lowercased. $$LABEL keeps the existing "All parcels"
        ' label.
        Assert.Equal({"All parcels: SINGLE|31.50|ind"}, Label("Simple", "$$LABEL: [DESCRIPT].First.UCase.Left(6)|[ACRES].Sum.Format(0.00)|[USE].Last.LCase"))
        ' Six features sum to 31.5, so the average is 31.5 / 6 = 5.25. The spread values are
        ' rounded to 3 places.
        Assert.Equal({"2.5/8/6/5.25/12/1.5/3.637/31.5/13.229"}, Label("Simple", "[ACRES].First/[ACRES].Last/[ACRES].Count/[ACRES].Average/[ACRES].Maximum/[ACRES].Minimum/[ACRES].StdDev.Round(3)/[ACRES].Sum/[ACRES].Variance.Round(3)"))
    End Sub

    <Fact>
    Public Sub UniqueValueLegendLabelsEachClassFromItsOwnFeatures()
        Assert.Equal({"AGR (AGR)", "COM (COM)", "IND (IND)", "RES (RES)"}, Label("Unique", "$$LABEL ($$VALUE)"))
        ' $$NEWLINE becomes vbCrLf. The class sums 12 + 7.5 + 8 + 4 and counts 1 + 2 + 1 + 2 add
        ' up to the whole layer's 31.5 and 6.
        Assert.Equal({"AGR: 12" & vbCrLf & "1", "COM: 7.5" & vbCrLf & "2", "IND: 8" & vbCrLf & "1", "RES: 4" & vbCrLf & "2"},
                     Label("Unique", "$$VALUE: [ACRES].Sum$$NEWLINE[OBJECTID].Count"))
    End Sub

    <Fact>
    Public Sub AllOtherValuesClassIsLabelledOnlyWhenAsked()
        ' When UpdateAllOtherValues is False, the default class keeps its text. Otherwise it gets
        ' the remaining 20 acres, and 4 + 7.5 + 20 = 31.5.
        Assert.Equal({"4", "7.5", "<all other values>"}, Label("UniqueDefault", "[ACRES].Sum", Sub(l) l.UpdateAllOtherValues = False))
        Assert.Equal({"4", "7.5", "20"}, Label("UniqueDefault", "[ACRES].Sum"))
    End Sub

    <Fact>
    Public Sub ClassBreaksAndBivariateLegendsAreLabelled()
        Assert.Equal({"4", "7.5", "20"}, Label("Breaks", "[ACRES].Sum"))
        Assert.Equal({"4", "7.5", "20"}, Label("BivariateBreaks", "[ACRES].Sum"))
        Assert.Equal({"1", "2", "1", "2"}, Label("BivariateUnique", "[USE].Count"))
        ' The bivariate renderer's own label list must match what the legend shows.
        Assert.Equal({"1", "2", "1", "2"}, CType(S.Layer("BivariateUnique").Renderer, BivariateRenderer).LegendLabels)
    End Sub

    <Fact>
    Public Sub LongLabelsWrapBetweenWords()
        ' "Total acres 31.5" has 16 characters, which is more than 12. The break falls at the
        ' space, leaving "Total acres" on the first line.
        Assert.Equal({"Total acres" & vbCrLf & "31.5"}, Label("Simple", "Total acres [ACRES].Sum", Sub(l) l.WrapTextIfLongerThan = 12))
    End Sub

    <Fact>
    Public Sub DefinitionQuerySkipsEmptyClasses()
        Dim labeler As New FENDEVEXLegendSymbolLabeler
        ' Only MakeLabels runs here, so the labels are checked in the labeler and never written to
        ' the layer.
        Assert.True(labeler.MakeLabels(S.Layer("Definition"), "[ACRES].Sum"))
        Assert.True(labeler.SkippedLegendItems)
        ' RES has no features under the definition query, so it keeps its original text instead of
        ' a sum.
        Assert.Equal({"12", "7.5", "8", "RES"}, labeler.Labels.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub SelectionAndDefinitionSelectionLimitTheFeatures()
        Assert.Equal({"31.5"}, Label("Simple", "[ACRES].Sum"))
        ' Applying the selection sums only the selected features, 6.5 of the 31.5 acres.
        Assert.Equal({"6.5"}, Label("Simple", "[ACRES].Sum", Sub(l) l.ApplySelectionSet = True))
        Assert.Equal({"8"}, Label("DefinitionSet", "[ACRES].Sum"))
    End Sub

    <Fact>
    Public Sub GeometryCountsIntersectingOrContainedFeatures()
        Dim area As New Envelope(0, 0, 15, 15)
        ' With no saved option, 4 features in the 15 by 15 area are counted.
        Assert.Equal({"4"}, Label("Simple", "[OBJECTID].Count", geometry:=area))
        S.SaveOnLayer("Simple", "SelriNexLegendLabelExtentOption", 1)
        ' After extent option 1 is saved on the layer, the same area counts 1 feature.
        Assert.Equal({"1"}, Label("Simple", "[OBJECTID].Count", geometry:=area))
    End Sub

    <Fact>
    Public Sub JoinedFieldsAreSummarizedPerClass()
        ' The owners table is joined to the layer, and each class takes the first joined NAME
        ' among its own features.
        Assert.Equal({"AGR Ben", "COM Ada", "IND Cy", "RES Ada"}, Label("Joined", "$$VALUE [owners.NAME].First"))
    End Sub

    <Fact>
    Public Sub ResetPutsBackTheLabelsFromBeforeTheFirstChange()
        Dim labeler As New FENDEVEXLegendSymbolLabeler
        Dim layer As ILayer = S.Layer("Unique")
        For Each expression As String In {"[ACRES].Sum", "[ACRES].Count"}
            ' Labels are set twice, so the reset must go back past both rounds.
            Assert.True(labeler.MakeLabels(layer, expression) AndAlso labeler.SetLabels(layer))
        Next
        Assert.True(labeler.ResetLabels(layer))
        ' The original class values come back, not the sums from the first round.
        Assert.Equal({"AGR", "COM", "IND", "RES"}, S.Layer("Unique").LegendLabels())
    End Sub

    <Theory>
    <InlineData("Simple", "[ACRES", "Missing close bracket(""]"") on field name.")>
    <InlineData("Simple", "", "Expression is empty.")>
    <InlineData("Simple", "[NOPE].Sum", "Field ""NOPE"" does not exist in attribute table!")>
    <InlineData("Simple", "[USE].Sum", "Field ""USE"" field type does not support selected summary method!")>
    <InlineData("Grouped", "[ACRES].Sum", "Grouped Values Not Allowed!")>
    <InlineData("DotDensity", "[ACRES].Sum", "Layer's legend must be a Simple, Unique Value, Graduated Color/Symbol, or Multi-Attribute type!")>
    Public Sub VerifyExpressionNamesWhatIsWrong(ByVal layerName As String, ByVal expression As String, ByVal message As String)
        Dim labeler As New FENDEVEXLegendSymbolLabeler
        Assert.False(labeler.VerifyExpression(S.Layer(layerName), expression))
        ' xUnit's StartsWith takes the expected start first, so Message only needs to begin with
        ' the given text.
        Assert.StartsWith(message, labeler.Message)
    End Sub

    <Fact>
    Public Sub SavedPropertiesAreReadAndRemoved()
        Dim labeler As New FENDEVEXLegendSymbolLabeler
        Dim layer As ILayer = S.Layer("Unique")
        ' A layer with no saved properties gives an empty expression.
        Assert.Equal("", labeler.LabelExpression(layer))
        S.SaveOnLayer("Unique", "SelriNexLegendLabelExpression", "[ACRES].Sum", "SelriNexLegendLabelConsiderExtent", True,
                    "SelriNexLegendLabelDoNotAutoRefresh", False, "SelriNexLegendLabelExtentOption", 2)
        Assert.Equal("[ACRES].Sum", labeler.LabelExpression(layer))
        ' A saved DoNotAutoRefresh of False makes the legend count as auto-refreshed.
        Assert.True(labeler.IsAutoRefreshedLegend(layer))
        Assert.True(labeler.IsUsingMapSeriesPolygonExtent(layer))
        labeler.RemoveLegendSymbolLabelProperties(layer)
        ' Removing the properties must drop the whole property set saved on the layer.
        Assert.Empty(S.Layer("Unique").Extensions)
    End Sub
End Class
