' Stand-in for the CAD host's architectural API: geos, tags, named dictionaries, property set
' definitions and schedule tables, kept in memory. A plain version written from the plug-in's
' callers; it does not draw or evaluate a schedule table.

Namespace Autodesk.Aec.DatabaseServices

    Public Class Geo
        Inherits Entity

        Public Property Ecs As Matrix3d = Matrix3d.Identity
    End Class

    Public Class Door
        Inherits Geo
    End Class

    Public Class MultiViewBlockReference
        Inherits Geo

        Public Property Location As Point3d
        Public ReadOnly Property Anchor As DBObject

        Public Sub SetAnchor(anchor As DBObject)
            _Anchor = anchor
        End Sub
    End Class

    ''' <summary>A drawing's dictionary of named records; each kind of dictionary keeps its own names.</summary>
    Public MustInherit Class NamedDictionary
        Private ReadOnly db As Database

        Public Sub New(db As Database)
            Me.db = db
        End Sub

        Private Function Key(name As String) As String
            Return Me.GetType().Name & "|" & name
        End Function

        ''' <summary>
        ''' The transaction argument is ignored here, and the check scans every object in the
        ''' drawing for this record's key; the host's Has reads the dictionary through the given
        ''' transaction.
        ''' </summary>
        Public Function Has(name As String, tr As Transaction) As Boolean
            Dim recordKey = Key(name)
            Return db.Objects.Exists(Function(o) recordKey.Equals(o.Owner))
        End Function

        Public Function GetAt(name As String) As ObjectId
            Dim recordKey = Key(name)
            Return db.Objects.Find(Function(o) recordKey.Equals(o.Owner)).ObjectId
        End Function

        Public Sub AddNewRecord(name As String, obj As DBObject)
            db.Add(obj, Key(name))
        End Sub
    End Class

End Namespace

Namespace Autodesk.Aec.PropertyData.DatabaseServices

    Public Class DictionaryScheduleTableStyle
        Inherits NamedDictionary

        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    Public Class DictionaryPropertySetDefinitions
        Inherits NamedDictionary

        Public Sub New(db As Database)
            MyBase.New(db)
        End Sub
    End Class

    ''' <summary>
    ''' Definitions here holds bare property names, and a property's position in that list serves as
    ''' its id; the host's collection holds PropertyDefinition objects, each with its own Id.
    ''' </summary>
    Public Class PropertySetDefinition
        Inherits DBObject

        ' Host: adding the named properties.
        Public ReadOnly Property Definitions As New PropertyDefinitionCollection()
    End Class

    ''' <summary>The property names of a definition; IndexOf gives a name's position, or -1.</summary>
    Public Class PropertyDefinitionCollection
        Inherits List(Of String)
    End Class

    Public Enum ScheduleTableStyleColumnType
        PropertyValue = 1
    End Enum

    Public Enum SortOrder
        Ascending
        Descending
    End Enum

    Public Class ScheduleTableCellFormat
        Public Property Alignment As AttachmentPoint
        Public Property Height As Double
    End Class

    Public Class ScheduleTableStyle
        Inherits DBObject

        Public Property Description As String
        Public Property Title As String
        Public ReadOnly Property DefaultCellFormat As New ScheduleTableCellFormat()
        Public ReadOnly Property TitleFormat As New ScheduleTableCellFormat()
        Public Property AppliesToFilter As StringCollection
        ' Add returns the new column's index.
        Public ReadOnly Property Columns As New ArrayList()
        Public ReadOnly Property Sortings As New ScheduleTableSortingCollection()
        Public ReadOnly Property Tree As New ScheduleTableStyleHeaderTree()

        ''' <summary>The standard cell formats.</summary>
        Public Overrides Sub SetToStandard(db As Database)
            ' Only these two heights are set here; the host's SetToStandard sets up more of a
            ' standard style than the two heights.
            DefaultCellFormat.Height = 2
            TitleFormat.Height = 3
        End Sub
    End Class

    Public Class ScheduleTableStyleHeaderNode
        Inherits DBObject

        Friend Parent As ScheduleTableStyleHeaderNode
        Public Property Name As String
        Public ReadOnly Property Children As New List(Of ScheduleTableStyleHeaderNode)
    End Class

    Public Class ScheduleTableStyleColumn
        Inherits ScheduleTableStyleHeaderNode

        Public Property ColumnType As ScheduleTableStyleColumnType
        Public Property PropertySetDefinitionId As ObjectId
        Public Property PropertyId As Integer
        Public Property Heading As String
    End Class

    Public Class ScheduleTableStyleHeaderTree
        Public ReadOnly Property Root As New ScheduleTableStyleHeaderNode()

        ''' <summary>
        ''' Makes a node named name, moves children under it and puts it under parent at index
        ''' among its children (last when past the end).
        ''' </summary>
        Public Function InsertNode(name As String, index As Integer, parent As ScheduleTableStyleHeaderNode,
                                   children As ScheduleTableStyleHeaderNode()) As ScheduleTableStyleHeaderNode
            Dim node As New ScheduleTableStyleHeaderNode() With {.Name = name, .Parent = parent}
            For Each child In children
                child.Parent?.Children.Remove(child)
                child.Parent = node
            Next
            node.Children.AddRange(children)
            parent.Children.Insert(Math.Min(index, parent.Children.Count), node)
            Return node
        End Function
    End Class

    Public Class ScheduleTableSorting
        Inherits DBObject

        Public ReadOnly Property PropertySetDefinitionId As ObjectId
        Public ReadOnly Property PropertyId As Integer
        Public Property SortOrder As SortOrder

        Public Sub SetColumn(propertySetDefinitionId As ObjectId, propertyId As Integer, flag As Boolean)
            _PropertySetDefinitionId = propertySetDefinitionId
            _PropertyId = propertyId
        End Sub
    End Class

    Public Class ScheduleTableSortingCollection
        Inherits List(Of ScheduleTableSorting)
    End Class

    Public Class ScheduleTable
        Inherits Geo

        Public Property StyleId As ObjectId
        Public ReadOnly Property Selection As ObjectIdCollection
        Public ReadOnly Property SecondSelection As ObjectIdCollection
        Public Property AutomaticUpdate As Boolean
        Public Property Location As Point3d
        Public Property Scale As Double

        Public Sub SetSelectionSet(selection As ObjectIdCollection, second As ObjectIdCollection)
            _Selection = selection
            _SecondSelection = second
        End Sub
    End Class

    Public Class AnchorExtendedTagToEntity
        Inherits DBObject

        Public Property ForceHorizontal As Boolean
        Public Property ReferencedEntityId As ObjectId
    End Class

End Namespace
