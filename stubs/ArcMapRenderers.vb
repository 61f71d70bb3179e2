' Stand-in for ArcMap/ArcObjects renderers: simple, unique value (with grouped classes and the
' "all other values" class last), class breaks and bivariate, each keeping its own labels.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto
    Public Class SimpleRenderer
        Implements IFeatureRenderer, ISimpleRenderer
        Public Property Label() As String = "" Implements ISimpleRenderer.Label
    End Class

    ''' <summary>A renderer this tool does not support.</summary>
    Public Class DotDensityRenderer
        Implements IFeatureRenderer
    End Class

    Public Class UniqueValueRenderer
        Implements IFeatureRenderer, IUniqueValueRenderer, IRendererClasses
        ''' <summary>
        ''' The delimiter is a fixed constant here; IUniqueValueRenderer itself has a FieldDelimiter
        ''' property that can be read and set, and this class has no such property.
        ''' </summary>
        Public Const FieldDelimiter As String = ", "
        Friend ReadOnly FieldNames As New List(Of String)
        ' The values of each class; a class with several values is a group.
        Friend ReadOnly Classes As New List(Of List(Of String))
        Friend ReadOnly ClassLabels As New List(Of String)
        Public Property DefaultLabel() As String = "<all other values>" Implements IUniqueValueRenderer.DefaultLabel
        Public Property UseDefaultSymbol() As Boolean Implements IUniqueValueRenderer.UseDefaultSymbol

        Public ReadOnly Property FieldCount() As Integer Implements IUniqueValueRenderer.FieldCount
            Get
                Return FieldNames.Count
            End Get
        End Property
        Public ReadOnly Property Field(ByVal index As Integer) As String Implements IUniqueValueRenderer.Field
            Get
                Return FieldNames(index)
            End Get
        End Property
        Public ReadOnly Property ValueCount() As Integer Implements IUniqueValueRenderer.ValueCount
            Get
                Return Classes.Sum(Function(c) c.Count)
            End Get
        End Property
        Public ReadOnly Property Value(ByVal index As Integer) As String Implements IUniqueValueRenderer.Value
            Get
                Return Classes.SelectMany(Function(c) c).ElementAt(index)
            End Get
        End Property
        Public Property Label(ByVal classValue As String) As String Implements IUniqueValueRenderer.Label
            Get
                Return ClassLabels(ClassOf(classValue))
            End Get
            Set(ByVal text As String)
                ClassLabels(ClassOf(classValue)) = text
            End Set
        End Property
        Private Function ClassOf(ByVal classValue As String) As Integer
            Dim i As Integer = Classes.FindIndex(Function(c) c.Contains(classValue))
            If i < 0 Then Throw New ArgumentException("No class has the value " & classValue)
            Return i
        End Function
        Public ReadOnly Property ClassCount() As Integer Implements IRendererClasses.ClassCount
            Get
                Return Classes.Count + If(UseDefaultSymbol, 1, 0)
            End Get
        End Property
        Public ReadOnly Property [Class](ByVal index As Integer) As String Implements IRendererClasses.Class
            Get
                Return If(index < Classes.Count, ClassLabels(index), DefaultLabel)
            End Get
        End Property
        ''' <summary>The clause of a class; for the default class, none of the others.</summary>
        Public ReadOnly Property WhereClause(ByVal index As Integer, ByVal table As ITable) As String Implements IRendererClasses.WhereClause
            Get
                If index < Classes.Count Then Return ClassClause(Classes(index), table)
                Return "NOT (" & String.Join(" OR ", Classes.Select(Function(c) ClassClause(c, table))) & ")"
            End Get
        End Property
        Private Function ClassClause(ByVal values As List(Of String), ByVal table As ITable) As String
            Return "(" & String.Join(" OR ", values.Select(Function(v) ValueClause(v, table))) & ")"
        End Function
        Private Function ValueClause(ByVal classValue As String, ByVal table As ITable) As String
            Dim parts As String() = Split(classValue, FieldDelimiter)
            Dim terms As New List(Of String)
            For i As Integer = 0 To FieldNames.Count - 1
                Dim type As esriFieldType = table.Fields.Field(table.FindField(FieldNames(i))).Type
                Dim literal As String = parts(i)
                If type = esriFieldType.esriFieldTypeString Then literal = "'" & parts(i).Replace("'", "''") & "'"
                terms.Add("[" & FieldNames(i) & "] = " & literal)
            Next
            Return "(" & String.Join(" AND ", terms) & ")"
        End Function
    End Class

    Public Class ClassBreaksRenderer
        Implements IFeatureRenderer, IClassBreaksRenderer, IRendererClasses
        Friend ReadOnly Breaks As New List(Of Double)
        Friend ReadOnly Labels As New List(Of String)
        Public Property Field() As String Implements IClassBreaksRenderer.Field
        Public Property MinimumBreak() As Double Implements IClassBreaksRenderer.MinimumBreak

        Public ReadOnly Property BreakCount() As Integer Implements IClassBreaksRenderer.BreakCount
            Get
                Return Breaks.Count
            End Get
        End Property
        Public ReadOnly Property Break(ByVal index As Integer) As Double Implements IClassBreaksRenderer.Break
            Get
                Return Breaks(index)
            End Get
        End Property
        Public Property Label(ByVal index As Integer) As String Implements IClassBreaksRenderer.Label
            Get
                Return Labels(index)
            End Get
            Set(ByVal text As String)
                Labels(index) = text
            End Set
        End Property
        Public ReadOnly Property ClassCount() As Integer Implements IRendererClasses.ClassCount
            Get
                Return Breaks.Count
            End Get
        End Property
        Public ReadOnly Property [Class](ByVal index As Integer) As String Implements IRendererClasses.Class
            Get
                Return Labels(index)
            End Get
        End Property
        Public ReadOnly Property WhereClause(ByVal index As Integer, ByVal table As ITable) As String Implements IRendererClasses.WhereClause
            Get
                Dim inv As IFormatProvider = Globalization.CultureInfo.InvariantCulture
                Dim low As String = If(index = 0, "[" & Field & "] >= " & MinimumBreak.ToString(inv), "[" & Field & "] > " & Breaks(index - 1).ToString(inv))
                Return "(" & low & " AND [" & Field & "] <= " & Breaks(index).ToString(inv) & ")"
            End Get
        End Property
    End Class

    Public Class BivariateRenderer
        Implements IFeatureRenderer, IBivariateRenderer
        Public Property MainRenderer() As IFeatureRenderer Implements IBivariateRenderer.MainRenderer
        ''' <summary>The legend's labels, as CreateLegend last built them from the main renderer.</summary>
        Public ReadOnly LegendLabels As New List(Of String)
        ''' <summary>
        ''' Only the main renderer's class labels are copied; the real IBivariateRenderer also has a
        ''' VariationRenderer, which this stub lacks, so no part of a variation renderer ever
        ''' reaches the legend.
        ''' </summary>
        Public Sub CreateLegend() Implements IBivariateRenderer.CreateLegend
            Dim classes As IRendererClasses = CType(MainRenderer, IRendererClasses)
            LegendLabels.Clear()
            For i As Integer = 0 To classes.ClassCount - 1
                LegendLabels.Add(classes.Class(i))
            Next
        End Sub
    End Class
End Namespace
