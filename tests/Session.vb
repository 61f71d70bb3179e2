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

    Public Function Layer(ByVal name As String) As FeatureLayer
        Return Doc.FocusMap.LayerList.Cast(Of FeatureLayer)().First(Function(l) l.Name = name)
    End Function
End Class
