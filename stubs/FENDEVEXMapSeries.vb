' Stand-in for FENDEVEXMapSeries, the maker's map series extension: the pages of a data frame are
' the features of the index layer its stand-in map document names, in OID order, from page 1.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace FENDEVEXMapSeries
    Public Class FENDEVEXMapSeriesManager
        Private m_frame As IMapFrame

        Private Shared Function IndexLayer(ByVal frame As IMapFrame) As FeatureLayer
            Dim map As Map = TryCast(frame.Map, Map)
            Return If(map Is Nothing, Nothing, map.IndexLayer)
        End Function

        Private Shared Function Pages(ByVal frame As IMapFrame) As List(Of IFeature)
            Dim result As New List(Of IFeature)
            Dim cursor As IFeatureCursor = IndexLayer(frame).FeatureClass.Search(Nothing, False)
            Dim feature As IFeature = cursor.NextFeature()
            Do Until feature Is Nothing
                result.Add(feature)
                feature = cursor.NextFeature()
            Loop
            Return result.OrderBy(Function(f) f.OID).ToList()
        End Function

        Public Function IsMapSeriesFrame(ByVal frame As IMapFrame) As Boolean
            Return IndexLayer(frame) IsNot Nothing
        End Function

        Public Function CanDrawPages(ByVal frame As IMapFrame) As Boolean
            Return IsMapSeriesFrame(frame) AndAlso Pages(frame).Count > 0
        End Function

        Public Sub SetMapFrame(ByVal frame As IMapFrame)
            m_frame = frame
        End Sub

        Public ReadOnly Property DefaultPage() As Integer
            Get
                Return 1
            End Get
        End Property

        Public Function GetPageFeature(ByVal page As Integer) As IFeature
            Return Pages(m_frame)(page - 1)
        End Function
    End Class
End Namespace
