' Stand-in for ArcMap/ArcObjects data access: feature classes and tables read from CSV files,
' rows and features with an envelope shape, cursors, selection sets and joins. Where clauses are
' evaluated by System.Data's DataTable.Select. ArcMap itself is not to be had.
Imports System.Data
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase
    Public Class Field
        Implements IField
        Public Sub New(ByVal name As String, ByVal aliasName As String, ByVal type As esriFieldType, ByVal length As Integer)
            Me.Name = name : Me.AliasName = aliasName : Me.Type = type : Me.Length = length
        End Sub
        Public ReadOnly Property Name() As String Implements IField.Name
        Public ReadOnly Property AliasName() As String Implements IField.AliasName
        Public ReadOnly Property Type() As esriFieldType Implements IField.Type
        Public ReadOnly Property Length() As Integer Implements IField.Length
        ''' <summary>
        ''' Precision and Scale are never set, so both always read 0, whereas an ArcObjects field
        ''' reports the precision and scale it was defined with.
        ''' </summary>
        Public ReadOnly Property Precision() As Integer Implements IField.Precision
        Public ReadOnly Property Scale() As Integer Implements IField.Scale
    End Class

    Public Class Fields
        Implements IFields
        Friend ReadOnly List As New List(Of Field)
        Public ReadOnly Property FieldCount() As Integer Implements IFields.FieldCount
            Get
                Return List.Count
            End Get
        End Property
        Public ReadOnly Property Field(ByVal index As Integer) As IField Implements IFields.Field
            Get
                Return List(index)
            End Get
        End Property
        Friend Function IndexOf(ByVal name As String) As Integer
            Return List.FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>A row of a table; a feature when the table has a shape.</summary>
    Public Class Row
        Implements IFeature
        Friend ReadOnly Data As DataRow
        Private ReadOnly m_oidColumn As Integer
        Friend Sub New(ByVal data As DataRow, ByVal oidColumn As Integer)
            Me.Data = data : m_oidColumn = oidColumn
        End Sub
        Public ReadOnly Property OID() As Integer Implements IRow.OID
            Get
                Return CInt(Data(m_oidColumn))
            End Get
        End Property
        Public ReadOnly Property Value(ByVal index As Integer) As Object Implements IRow.Value
            Get
                Return Data(index)
            End Get
        End Property
        Friend ReadOnly Property Shape() As Envelope
            Get
                Dim t As Table = CType(Data.Table.ExtendedProperties("Table"), Table)
                Return CType(Data(t.ShapeIndex), Envelope)
            End Get
        End Property
        Public ReadOnly Property ShapeCopy() As IGeometry Implements IFeature.ShapeCopy
            Get
                Return CType(Shape.Clone(), IGeometry)
            End Get
        End Property
    End Class

    Public Class Cursor
        Implements ICursor, IFeatureCursor
        Private ReadOnly m_rows As IEnumerator(Of Row)
        Friend Sub New(ByVal rows As IEnumerable(Of Row))
            m_rows = rows.ToList().GetEnumerator()
        End Sub
        ''' <summary>
        ''' Each call hands out a distinct Row, and the recycling argument of Search is ignored; an
        ''' ArcObjects recycling cursor hands back the same row object each time, filled with the
        ''' next row's values.
        ''' </summary>
        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return If(m_rows.MoveNext(), m_rows.Current, Nothing)
        End Function
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return If(m_rows.MoveNext(), m_rows.Current, Nothing)
        End Function
    End Class

    ''' <summary>A table kept in a DataTable; with a Shape field it is also a feature class.</summary>
    Public Class Table
        Implements ITable, IFeatureClass
        Friend ReadOnly Data As DataTable
        Friend ReadOnly FieldList As New Fields
        Friend OidIndex As Integer = -1
        Friend ShapeIndex As Integer = -1
        Public ReadOnly Property Name() As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
            Data = New DataTable(name)
            Data.ExtendedProperties("Table") = Me
        End Sub

        ''' <summary>
        ''' Reads a CSV file whose header names each column as NAME:Type (a esriFieldType name
        ''' without its prefix). A Geometry column holds "xmin ymin xmax ymax".
        ''' </summary>
        Public Shared Function FromCsv(ByVal path As String) As Table
            Dim t As New Table(IO.Path.GetFileNameWithoutExtension(path))
            Dim lines As String() = IO.File.ReadAllLines(path).Where(Function(l) l.Trim() <> "").ToArray()
            For Each head As String In SplitCsv(lines(0))
                Dim parts As String() = head.Split(":"c)
                Dim type As esriFieldType = CType([Enum].Parse(GetType(esriFieldType), "esriFieldType" & parts(1).Trim(), True), esriFieldType)
                t.AddField(parts(0).Trim(), parts(0).Trim(), type)
            Next
            For Each line As String In lines.Skip(1)
                Dim cells As String() = SplitCsv(line)
                Dim values(cells.Length - 1) As Object
                For i As Integer = 0 To cells.Length - 1
                    values(i) = ParseValue(cells(i), t.FieldList.List(i).Type)
                Next
                t.Data.Rows.Add(values)
            Next
            Return t
        End Function

        Private Shared Function SplitCsv(ByVal line As String) As String()
            Return Regex.Matches(line, "(?<=^|,)(""(?:[^""]|"""")*""|[^,]*)").Cast(Of Match)().Select(Function(m) m.Value.Trim().Trim(""""c).Replace("""""", """")).ToArray()
        End Function

        Private Shared Function ParseValue(ByVal text As String, ByVal type As esriFieldType) As Object
            If text = "" AndAlso type <> esriFieldType.esriFieldTypeString Then Return DBNull.Value
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Select Case type
                Case esriFieldType.esriFieldTypeSmallInteger : Return Short.Parse(text, inv)
                Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : Return Integer.Parse(text, inv)
                Case esriFieldType.esriFieldTypeSingle : Return Single.Parse(text, inv)
                Case esriFieldType.esriFieldTypeDouble : Return Double.Parse(text, inv)
                Case esriFieldType.esriFieldTypeDate : Return Date.Parse(text, inv)
                Case esriFieldType.esriFieldTypeGeometry : Return Envelope.Parse(text)
                Case Else : Return text
            End Select
        End Function

        Friend Sub AddField(ByVal name As String, ByVal aliasName As String, ByVal type As esriFieldType)
            ' A field's Length comes only from its type through this table, so every string field
            ' is 50 long whatever the source declares; ArcObjects gives the length each field was
            ' created with.
            Dim lengths As Integer() = {2, 4, 4, 8, 50, 8, 4, 0, 0}
            FieldList.List.Add(New Field(name, aliasName, type, lengths(type)))
            Dim clr As System.Type() = {GetType(Short), GetType(Integer), GetType(Single), GetType(Double), GetType(String), GetType(Date), GetType(Integer), GetType(Object), GetType(Object)}
            Data.Columns.Add(name, clr(type))
            If type = esriFieldType.esriFieldTypeOID AndAlso OidIndex < 0 Then OidIndex = FieldList.List.Count - 1
            If type = esriFieldType.esriFieldTypeGeometry AndAlso ShapeIndex < 0 Then ShapeIndex = FieldList.List.Count - 1
        End Sub

        Public ReadOnly Property Fields() As IFields Implements ITable.Fields
            Get
                Return FieldList
            End Get
        End Property
        Public Function FindField(ByVal name As String) As Integer Implements ITable.FindField
            Return FieldList.IndexOf(name)
        End Function
        Public ReadOnly Property ShapeFieldName() As String Implements IFeatureClass.ShapeFieldName
            Get
                Return If(ShapeIndex < 0, "", FieldList.List(ShapeIndex).Name)
            End Get
        End Property

        Friend Function Rows() As IEnumerable(Of Row)
            Return Data.Rows.Cast(Of DataRow)().Select(Function(r) New Row(r, OidIndex))
        End Function

        ''' <summary>The rows that pass the filter's where clause and, for a spatial filter, its relation.</summary>
        Friend Function Matching(ByVal rows As IEnumerable(Of Row), ByVal queryFilter As IQueryFilter) As IEnumerable(Of Row)
            If queryFilter Is Nothing Then Return rows
            Dim result As IEnumerable(Of Row) = rows
            If Not String.IsNullOrEmpty(queryFilter.WhereClause) Then
                Dim keep As New HashSet(Of DataRow)(Data.Select(ToDataExpression(queryFilter.WhereClause)))
                result = result.Where(Function(r) keep.Contains(r.Data))
            End If
            If TypeOf queryFilter Is ISpatialFilter AndAlso CType(queryFilter, ISpatialFilter).Geometry IsNot Nothing Then
                Dim sf As ISpatialFilter = CType(queryFilter, ISpatialFilter)
                Dim area As Polygon = Polygon.FromGeometry(sf.Geometry)
                ' Only esriSpatialRelContains is told apart here, and every other SpatialRel value
                ' reaches Relates alike, whereas ArcObjects tests each spatial relation by its own
                ' rule.
                Dim containsOnly As Boolean = sf.SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                result = result.Where(Function(r) area.Relates(r.Shape, containsOnly))
            End If
            Return result.ToList()
        End Function

        ''' <summary>Double-quoted and dotted field names become [bracketed] names for DataTable.Select.</summary>
        Friend Function ToDataExpression(ByVal whereClause As String) As String
            Dim s As String = Regex.Replace(whereClause, """([^""]*)""", "[$1]")
            For Each f As Field In FieldList.List
                If f.Name.Contains(".") Then s = Regex.Replace(s, "(?<![\[\w.])" & Regex.Escape(f.Name) & "(?![\w\]])", "[" & f.Name & "]", RegexOptions.IgnoreCase)
            Next
            Return s
        End Function

        Public Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As ICursor Implements ITable.Search
            Return New Cursor(Matching(Rows(), filter))
        End Function
        Private Function SearchFeatures(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New Cursor(Matching(Rows(), filter))
        End Function
        ''' <summary>
        ''' An OID that has no row gives Nothing here, while the GetRow of ArcObjects raises an
        ''' error for it.
        ''' </summary>
        Public Function GetRow(ByVal oid As Integer) As IRow Implements ITable.GetRow
            Return Rows().FirstOrDefault(Function(r) r.OID = oid)
        End Function
    End Class

    ''' <summary>
    ''' A layer's table joined to another: every field is named Table.Field, and each row of the
    ''' layer is matched to the first joined row whose key equals its own.
    ''' </summary>
    Public Class JoinedTable
        Inherits Table
        Implements IRelQueryTable

        Public Sub New(ByVal source As Table, ByVal joined As Table, ByVal sourceKey As String, ByVal joinedKey As String)
            MyBase.New(source.Name)
            For Each t As Table In {source, joined}
                For Each f As Field In t.FieldList.List
                    AddField(t.Name & "." & f.Name, t.Name & "." & f.Name, f.Type)
                Next
            Next
            Dim lookup As New Dictionary(Of String, DataRow)
            For Each r As DataRow In joined.Data.Rows
                Dim key As String = Convert.ToString(r(joinedKey))
                If Not lookup.ContainsKey(key) Then lookup(key) = r
            Next
            For Each r As DataRow In source.Data.Rows
                Dim match As DataRow = Nothing
                lookup.TryGetValue(Convert.ToString(r(sourceKey)), match)
                Data.Rows.Add(r.ItemArray.Concat(If(match Is Nothing, Enumerable.Repeat(Of Object)(DBNull.Value, joined.Data.Columns.Count), match.ItemArray)).ToArray())
            Next
        End Sub
    End Class

    Public Class SelectionSet
        Implements ISelectionSet
        Private ReadOnly m_table As Table
        Friend ReadOnly OIDs As HashSet(Of Integer)
        Public Sub New(ByVal table As Table, ByVal oids As IEnumerable(Of Integer))
            m_table = table
            Me.OIDs = New HashSet(Of Integer)(oids)
        End Sub
        Public ReadOnly Property Count() As Integer Implements ISelectionSet.Count
            Get
                Return OIDs.Count
            End Get
        End Property
        Public Sub Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean, ByRef cursor As ICursor) Implements ISelectionSet.Search
            cursor = New Cursor(m_table.Matching(m_table.Rows().Where(Function(r) OIDs.Contains(r.OID)), filter))
        End Sub
    End Class

    Public Class DatasetName
        Implements IName, IDatasetName
        Public Sub New(ByVal name As String, ByVal category As String)
            Me.Name = name : Me.Category = category
        End Sub
        Public ReadOnly Property Name() As String Implements IDatasetName.Name
        Public ReadOnly Property Category() As String Implements IDatasetName.Category
    End Class
End Namespace
