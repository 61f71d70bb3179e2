Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

''' <summary>A new stand-in application with data/test.map open in it.</summary>
Public Class Session
    Public ReadOnly App As New MxApplication

    Public Sub New(Optional ByVal document As String = "test.map")
        App.OpenDocument(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", document))
    End Sub

    Public ReadOnly Property Doc() As MxDocument
        Get
            Return CType(App.Document, MxDocument)
        End Get
    End Property

    ''' <summary>Adds a property set with these names and values to the layer, as the labeler saves its options.</summary>
    Public Sub SaveOnLayer(ByVal layerName As String, ByVal ParamArray nameValues As Object())
        Dim props As New ESRI.ArcGIS.esriSystem.PropertySet
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            props.SetProperty(CStr(nameValues(i)), nameValues(i + 1))
        Next
        Layer(layerName).AddExtension(props)
    End Sub

    Public Function Layer(ByVal name As String) As FeatureLayer
        Return Doc.FocusMap.LayerList.Cast(Of FeatureLayer)().First(Function(l) l.Name = name)
    End Function
End Class
