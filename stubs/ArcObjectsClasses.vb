' Stand-in for the ArcObjects classes the plug-in creates with New (UID, PropertySet, BaseStatistics,
' geometry, UnitConverter, MouseCursor, filters, BaseCommand and the component categories). Each one
' does its real work in plain .NET, since ArcObjects is not to be had.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.esriSystem
    Public Class UID
        Implements IUID
        Private m_value As Object
        Public Property Value() As Object Implements IUID.Value
            Get
                Return m_value
            End Get
            Set(ByVal value As Object)
                m_value = value
            End Set
        End Property
        Public Sub Generate() Implements IUID.Generate
            m_value = "{" & Guid.NewGuid().ToString().ToUpper() & "}"
        End Sub
    End Class

    Public Class PropertySet
        Implements IPropertySet, stdole.IUnknown
        Private ReadOnly m_names As New List(Of String)
        Private ReadOnly m_values As New List(Of Object)
        Public ReadOnly Property Count() As Integer Implements IPropertySet.Count
            Get
                Return m_names.Count
            End Get
        End Property
        Public Function GetProperty(ByVal name As String) As Object Implements IPropertySet.GetProperty
            Dim i As Integer = IndexOf(name)
            If i < 0 Then Throw New ArgumentException("Property not found: " & name)
            Return m_values(i)
        End Function
        Public Sub SetProperty(ByVal name As String, ByVal value As Object) Implements IPropertySet.SetProperty
            Dim i As Integer = IndexOf(name)
            If i < 0 Then
                m_names.Add(name)
                m_values.Add(value)
            Else
                m_values(i) = value
            End If
        End Sub
        Public Sub GetAllProperties(ByRef names As Object, ByRef values As Object) Implements IPropertySet.GetAllProperties
            names = m_names.ToArray()
            values = m_values.ToArray()
        End Sub
        Private Function IndexOf(ByVal name As String) As Integer
            Return m_names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class BaseStatistics
        Implements IGenerateStatistics, IStatisticsResults
        Private m_values As New List(Of Double)
        Private m_simple As Boolean = True
        Private m_sample As Boolean = True
        Public Sub Reset(Optional ByVal simpleStats As Boolean = True) Implements IGenerateStatistics.Reset
            m_values.Clear()
            m_simple = simpleStats
        End Sub
        Public Property SimpleStats() As Boolean Implements IGenerateStatistics.SimpleStats
            Get
                Return m_simple
            End Get
            Set(ByVal value As Boolean)
                m_simple = value
            End Set
        End Property
        Public Property Sample() As Boolean Implements IGenerateStatistics.Sample
            Get
                Return m_sample
            End Get
            Set(ByVal value As Boolean)
                m_sample = value
            End Set
        End Property
        Public Sub AddValue(ByVal value As Double) Implements IGenerateStatistics.AddValue
            m_values.Add(value)
        End Sub
        Public ReadOnly Property Count() As Integer Implements IStatisticsResults.Count
            Get
                Return m_values.Count
            End Get
        End Property
        Public ReadOnly Property Sum() As Double Implements IStatisticsResults.Sum
            Get
                Dim total As Double = 0
                For Each v As Double In m_values
                    total += v
                Next
                Return total
            End Get
        End Property
        Public ReadOnly Property Mean() As Double Implements IStatisticsResults.Mean
            Get
                If m_values.Count = 0 Then Return 0
                Return Sum / m_values.Count
            End Get
        End Property
        Public ReadOnly Property Minimum() As Double Implements IStatisticsResults.Minimum
            Get
                If m_values.Count = 0 Then Return 0
                Return m_values.Min()
            End Get
        End Property
        Public ReadOnly Property Maximum() As Double Implements IStatisticsResults.Maximum
            Get
                If m_values.Count = 0 Then Return 0
                Return m_values.Max()
            End Get
        End Property
        Public ReadOnly Property StandardDeviation() As Double Implements IStatisticsResults.StandardDeviation
            Get
                Dim n As Integer = m_values.Count
                Dim divisor As Integer = If(m_sample, n - 1, n)
                If divisor <= 0 Then Return 0
                Dim avg As Double = Mean, squares As Double = 0
                For Each v As Double In m_values
                    squares += (v - avg) * (v - avg)
                Next
                Return Math.Sqrt(squares / divisor)
            End Get
        End Property
    End Class

    Public Class UnitConverter
        Implements IUnitConverter
        ' Metres in one unit; decimal degrees are taken at the equator.
        Private Shared Function MetersPer(ByVal units As esriUnits) As Double
            Select Case units
                Case esriUnits.esriInches : Return 0.0254
                Case esriUnits.esriPoints : Return 0.0254 / 72
                Case esriUnits.esriFeet : Return 0.3048
                Case esriUnits.esriYards : Return 0.9144
                Case esriUnits.esriMiles : Return 1609.344
                Case esriUnits.esriNauticalMiles : Return 1852
                Case esriUnits.esriMillimeters : Return 0.001
                Case esriUnits.esriCentimeters : Return 0.01
                Case esriUnits.esriDecimeters : Return 0.1
                Case esriUnits.esriKilometers : Return 1000
                Case esriUnits.esriDecimalDegrees : Return 111319.49079327357
                Case Else : Return 1
            End Select
        End Function
        Public Function ConvertUnits(ByVal value As Double, ByVal inUnits As esriUnits, ByVal outUnits As esriUnits) As Double Implements IUnitConverter.ConvertUnits
            Return value * MetersPer(inUnits) / MetersPer(outUnits)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    ''' <summary>What every geometry has: its spatial reference, which Project sets (there is one coordinate system here).</summary>
    Public MustInherit Class Geometry
        Implements IGeometry
        Public Property SpatialReference() As ISpatialReference Implements IGeometry.SpatialReference
        Public MustOverride ReadOnly Property Envelope() As IEnvelope Implements IGeometry.Envelope
        ''' <summary>
        ''' Unlike ArcObjects, where Project transforms the geometry's coordinates into the new
        ''' spatial reference, this stub only swaps the reference, so X, Y and the ring's vertices
        ''' stay as they were.
        ''' </summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub
    End Class

    Public Class Point
        Inherits Geometry
        Implements IPoint
        Public Property X() As Double Implements IPoint.X
        Public Property Y() As Double Implements IPoint.Y
        Public Overrides ReadOnly Property Envelope() As IEnvelope
            Get
                Return New Envelope(X, Y, X, Y)
            End Get
        End Property
    End Class

    Public Class Envelope
        Inherits Geometry
        Implements IEnvelope, ESRI.ArcGIS.esriSystem.IClone
        Public XMin, YMin, XMax, YMax As Double
        Public Sub New()
        End Sub
        Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
            PutCoords(x1, y1, x2, y2)
        End Sub
        ''' <summary>Reads "xmin ymin xmax ymax", as the stand-in's documents and CSV files write an envelope.</summary>
        Public Shared Function Parse(ByVal text As String) As Envelope
            Dim c As Double() = text.Split(" "c).Where(Function(s) s <> "").Select(Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray()
            Return New Envelope(c(0), c(1), c(2), c(3))
        End Function
        Public Sub PutCoords(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
            XMin = Math.Min(x1, x2) : XMax = Math.Max(x1, x2)
            YMin = Math.Min(y1, y2) : YMax = Math.Max(y1, y2)
        End Sub
        Public ReadOnly Property LowerLeft() As IPoint Implements IEnvelope.LowerLeft
            Get
                Return New Point With {.X = XMin, .Y = YMin}
            End Get
        End Property
        Public ReadOnly Property UpperRight() As IPoint Implements IEnvelope.UpperRight
            Get
                Return New Point With {.X = XMax, .Y = YMax}
            End Get
        End Property
        Public Overrides ReadOnly Property Envelope() As IEnvelope
            Get
                Return CType(Clone(), IEnvelope)
            End Get
        End Property
        Public Function Clone() As ESRI.ArcGIS.esriSystem.IClone Implements ESRI.ArcGIS.esriSystem.IClone.Clone
            Return New Envelope(XMin, YMin, XMax, YMax) With {.SpatialReference = SpatialReference}
        End Function
        Friend Function Corners() As Double(,)
            Return New Double(,) {{XMin, YMin}, {XMin, YMax}, {XMax, YMax}, {XMax, YMin}}
        End Function
    End Class

    ''' <summary>A single ring, held as its vertices.</summary>
    Public Class Polygon
        Inherits Geometry
        Implements IPolygon, ISegmentCollection, ITransform2D, IArea
        Friend Ring As New List(Of Double())

        Public Sub SetRectangle(ByVal envelope As IEnvelope) Implements ISegmentCollection.SetRectangle
            Dim e As Envelope = CType(envelope, Envelope)
            Ring.Clear()
            Dim c As Double(,) = e.Corners()
            For i As Integer = 0 To 3
                Ring.Add(New Double() {c(i, 0), c(i, 1)})
            Next
            SpatialReference = e.SpatialReference
        End Sub
        Public Sub Move(ByVal dx As Double, ByVal dy As Double) Implements ITransform2D.Move
            For Each p As Double() In Ring
                p(0) += dx : p(1) += dy
            Next
        End Sub
        Public Sub Scale(ByVal origin As IPoint, ByVal sx As Double, ByVal sy As Double) Implements ITransform2D.Scale
            For Each p As Double() In Ring
                p(0) = origin.X + (p(0) - origin.X) * sx
                p(1) = origin.Y + (p(1) - origin.Y) * sy
            Next
        End Sub
        Public Sub Rotate(ByVal origin As IPoint, ByVal rotationAngle As Double) Implements ITransform2D.Rotate
            Dim c As Double = Math.Cos(rotationAngle), s As Double = Math.Sin(rotationAngle)
            For Each p As Double() In Ring
                Dim dx As Double = p(0) - origin.X, dy As Double = p(1) - origin.Y
                p(0) = origin.X + dx * c - dy * s
                p(1) = origin.Y + dx * s + dy * c
            Next
        End Sub
        Public ReadOnly Property Centroid() As IPoint Implements IArea.Centroid
            Get
                Dim a As Double = 0, cx As Double = 0, cy As Double = 0
                For i As Integer = 0 To Ring.Count - 1
                    Dim p As Double() = Ring(i), q As Double() = Ring((i + 1) Mod Ring.Count)
                    Dim f As Double = p(0) * q(1) - q(0) * p(1)
                    a += f : cx += (p(0) + q(0)) * f : cy += (p(1) + q(1)) * f
                Next
                If a = 0 Then Return Envelope.LowerLeft
                Return New Point With {.X = cx / (3 * a), .Y = cy / (3 * a)}
            End Get
        End Property
        Public Overrides ReadOnly Property Envelope() As IEnvelope
            Get
                Dim e As New Envelope(Ring.Min(Function(p) p(0)), Ring.Min(Function(p) p(1)), Ring.Max(Function(p) p(0)), Ring.Max(Function(p) p(1)))
                e.SpatialReference = SpatialReference
                Return e
            End Get
        End Property

        ''' <summary>Whether an x,y lies inside the ring (even-odd rule).</summary>
        Friend Function ContainsPoint(ByVal x As Double, ByVal y As Double) As Boolean
            Dim inside As Boolean = False
            Dim j As Integer = Ring.Count - 1
            For i As Integer = 0 To Ring.Count - 1
                Dim pi As Double() = Ring(i), pj As Double() = Ring(j)
                If (pi(1) > y) <> (pj(1) > y) AndAlso x < (pj(0) - pi(0)) * (y - pi(1)) / (pj(1) - pi(1)) + pi(0) Then inside = Not inside
                j = i
            Next
            Return inside
        End Function

        ''' <summary>Turns any query geometry (polygon or envelope) into a polygon.</summary>
        Friend Shared Function FromGeometry(ByVal geometry As IGeometry) As Polygon
            If TypeOf geometry Is Polygon Then Return CType(geometry, Polygon)
            Dim p As New Polygon
            p.SetRectangle(geometry.Envelope)
            Return p
        End Function

        ''' <summary>Whether the ring contains or intersects the rectangle.</summary>
        Friend Function Relates(ByVal box As Envelope, ByVal containsOnly As Boolean) As Boolean
            Dim c As Double(,) = box.Corners()
            Dim allIn As Boolean = True, anyIn As Boolean = False
            For i As Integer = 0 To 3
                If ContainsPoint(c(i, 0), c(i, 1)) Then anyIn = True Else allIn = False
            Next
            If containsOnly Then Return allIn
            If anyIn Then Return True
            For Each p As Double() In Ring
                If p(0) >= box.XMin AndAlso p(0) <= box.XMax AndAlso p(1) >= box.YMin AndAlso p(1) <= box.YMax Then Return True
            Next
            For i As Integer = 0 To Ring.Count - 1
                Dim a As Double() = Ring(i), b As Double() = Ring((i + 1) Mod Ring.Count)
                For k As Integer = 0 To 3
                    If SegmentsCross(a(0), a(1), b(0), b(1), c(k, 0), c(k, 1), c((k + 1) Mod 4, 0), c((k + 1) Mod 4, 1)) Then Return True
                Next
            Next
            Return False
        End Function

        Private Shared Function SegmentsCross(ByVal ax As Double, ByVal ay As Double, ByVal bx As Double, ByVal by As Double, ByVal cx As Double, ByVal cy As Double, ByVal dx As Double, ByVal dy As Double) As Boolean
            Dim d1 As Double = (bx - ax) * (cy - ay) - (by - ay) * (cx - ax)
            Dim d2 As Double = (bx - ax) * (dy - ay) - (by - ay) * (dx - ax)
            Dim d3 As Double = (dx - cx) * (ay - cy) - (dy - cy) * (ax - cx)
            Dim d4 As Double = (dx - cx) * (by - cy) - (dy - cy) * (bx - cx)
            If d1 = 0 AndAlso d2 = 0 Then
                ' Collinear: they cross only where their spans overlap.
                Return Math.Max(Math.Min(ax, bx), Math.Min(cx, dx)) <= Math.Min(Math.Max(ax, bx), Math.Max(cx, dx)) AndAlso
                       Math.Max(Math.Min(ay, by), Math.Min(cy, dy)) <= Math.Min(Math.Max(ay, by), Math.Max(cy, dy))
            End If
            Return d1 * d2 <= 0 AndAlso d3 * d4 <= 0
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework
    Public Class MouseCursor
        Implements IMouseCursor
        ' 2 is the wait cursor; anything else is the arrow.
        Public Sub SetCursor(ByVal cursor As Object) Implements IMouseCursor.SetCursor
            ' ArcObjects also accepts other system cursor values and cursor pictures here, but
            ' this stub knows only the wait cursor and the arrow, and an argument that CInt cannot
            ' convert throws.
            System.Windows.Forms.Cursor.Current = If(CInt(cursor) = 2, Cursors.WaitCursor, Cursors.Default)
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class QueryFilter
        Implements IQueryFilter
        Public Property WhereClause() As String = "" Implements IQueryFilter.WhereClause
    End Class

    Public Class SpatialFilter
        Implements ISpatialFilter
        Public Property WhereClause() As String = "" Implements IQueryFilter.WhereClause
        Public Property Geometry() As IGeometry Implements ISpatialFilter.Geometry
        Public Property GeometryField() As String Implements ISpatialFilter.GeometryField
        Public Property SpatialRel() As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
    End Class
End Namespace

Namespace ESRI.ArcGIS.ADF.BaseClasses
    ''' <summary>The base of a command: the host reads these fields through the properties.</summary>
    Public MustInherit Class BaseCommand
        ''' <summary>
        ''' Unlike the ArcObjects BaseCommand, which also exposes category, message, tooltip and
        ''' bitmap as properties, this stub keeps those four fields but publishes only Caption,
        ''' Name, Enabled and Checked.
        ''' </summary>
        Protected m_category As String
        Protected m_caption As String
        Protected m_message As String
        Protected m_toolTip As String
        Protected m_name As String
        Protected m_bitmap As System.Drawing.Bitmap
        Protected m_enabled As Boolean = True
        Protected m_checked As Boolean

        Public ReadOnly Property Caption() As String
            Get
                Return m_caption
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property
        Public MustOverride Sub OnCreate(ByVal hook As Object)
        Public MustOverride Sub OnClick()
        Public Overridable ReadOnly Property Enabled() As Boolean
            Get
                Return m_enabled
            End Get
        End Property
        Public Overridable ReadOnly Property Checked() As Boolean
            Get
                Return m_checked
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs
    ''' <summary>Keeps a class's key in a component category, under that class's registry key.</summary>
    Public Class ComponentCategory
        Friend Shared Sub Register(ByVal regKey As String, ByVal category As String)
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(KeyPath(regKey, category))
            End Using
        End Sub
        Friend Shared Sub Unregister(ByVal regKey As String, ByVal category As String)
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKey(KeyPath(regKey, category), False)
        End Sub
        Private Shared Function KeyPath(ByVal regKey As String, ByVal category As String) As String
            ' ArcObjects registers a command under the classes root, keyed by the category's GUID.
            ' This stub drops the hive prefix up to the first backslash, writes under the current
            ' user's Software\Classes and keys the category by its plain name. So
            ' "HKEY_CLASSES_ROOT\CLSID\{X}" with MxCommands becomes
            ' "Software\Classes\CLSID\{X}\Implemented Categories\MxCommands".
            Return "Software\Classes\" & regKey.Substring(regKey.IndexOf("\"c) + 1) & "\Implemented Categories\" & category
        End Function
    End Class

    Public Class MxCommands
        Public Shared Sub Register(ByVal regKey As String)
            ComponentCategory.Register(regKey, "MxCommands")
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ComponentCategory.Unregister(regKey, "MxCommands")
        End Sub
    End Class

    Public Class MxExtension
        Public Shared Sub Register(ByVal regKey As String)
            ComponentCategory.Register(regKey, "MxExtension")
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ComponentCategory.Unregister(regKey, "MxExtension")
        End Sub
    End Class
End Namespace
