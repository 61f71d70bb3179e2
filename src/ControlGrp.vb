Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports FENDEVEXExceptionHandler.FENDEVEXExceptionClass
Imports FENDEVEXMapSeries.RasterObjects

''' <summary>
''' A public class with no members, fields or methods, so it carries no state or behavior.
''' </summary>
Public Class ControlGrp

End Class
