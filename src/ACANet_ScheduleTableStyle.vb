' Builds a schedule table style named ACAScheduleTableStyle for AecDbDoor objects and stores it in
' the drawing's schedule table style dictionary. Columns for ACAWidth, ACAHeight and ACAManualProp
' come from createColumn. createColumn resolves each one through findPropertySetDef, which returns
' a null id when the name is missing, and findPropertyDef, which returns -1 when it is missing,
' and returns Nothing on any failure. The style is configured in memory first, covering columns,
' header tree, descending width sort and a doubled title height. A transaction is opened only at
' the end, to add the style to the dictionary and commit. An existing style with the same name
' stops the command without saving.
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Collections.Specialized
Public Class ACANet_ScheduleTableStyle

    <CommandMethod("ACANetScheduleLabs", "AcaCreateScheduleTableStyle", CommandFlags.Modal)> _
    Public Sub createScheduleTableStyle()
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim styleName As String = "ACAScheduleTableStyle"
        Dim tableStyle As ScheduleTableStyle

        Try
            'Create a new schedule table style and configure the values.
            tableStyle = New ScheduleTableStyle()
            tableStyle.SetToStandard(db)
            tableStyle.SubSetDatabaseDefaults(db)
            tableStyle.Description = "Schedule Table Style defined by ACA.NET"
            tableStyle.DefaultCellFormat.Alignment = AttachmentPoint.MiddleCenter

            ' Applied to door ojects
            Dim filterList As StringCollection = New StringCollection()
            ' The filter holds AecDbDoor, the same class name that selectDoors matches when it
            ' builds a table's selection.
            filterList.Add("AecDbDoor")
            tableStyle.AppliesToFilter = filterList

            ' add columns
            Dim columnWidth As ScheduleTableStyleColumn = _
                createColumn("ACADoorObjects", "ACAWidth")
            tableStyle.Columns.Add(columnWidth)
            Dim columnHeight As ScheduleTableStyleColumn = _
                createColumn("ACADoorObjects", "ACAHeight")
            tableStyle.Columns.Add(columnHeight)
            Dim columnManualProp As ScheduleTableStyleColumn = _
                createColumn("ACADoorObjects", "ACAManualProp")
            tableStyle.Columns.Add(columnManualProp)
            ' Any column whose property set definition or property could not be resolved is
            ' Nothing. Returning here skips the transaction, so the style is never added to the
            ' dictionary.
            If columnWidth Is Nothing OrElse columnHeight Is Nothing OrElse columnManualProp Is Nothing Then
                ed.WriteMessage("error - cannot create the columns of the schedule table style: " + styleName + vbCrLf)
                Return
            End If

            'Add a header node called "ACA Table" with 2 child nodes, 
            'each of which has a child node.
            Dim tree As ScheduleTableStyleHeaderTree = tableStyle.Tree
            ' The list is a scratch buffer for each node's children. ToArray copies it, so
            ' clearing and refilling it does not change nodes already inserted.
            Dim tempList As List(Of ScheduleTableStyleHeaderNode) = _
                    New List(Of ScheduleTableStyleHeaderNode)()
            tempList.Add(columnWidth)
            tempList.Add(columnHeight)
            ' Dimension is given the width and height columns as children, and Make below is given
            ' the manual property column.
            Dim subNodeDimension As ScheduleTableStyleHeaderNode = _
                tree.InsertNode("Dimension", 1, tree.Root, tempList.ToArray())
            tempList.Clear()
            tempList.Add(columnManualProp)
            Dim subNodeMake As ScheduleTableStyleHeaderNode = _
                tree.InsertNode("Make", 2, tree.Root, tempList.ToArray())
            tempList.Clear()
            tempList.Add(subNodeDimension)
            tempList.Add(subNodeMake)

            ' insert nodes to table style
            tree.InsertNode("ACA Table", 1, tree.Root, tempList.ToArray())

            'Sort by ACA Width descending
            Dim tableSortings As ScheduleTableSortingCollection = _
                tableStyle.Sortings
            Dim sorting As ScheduleTableSorting = New ScheduleTableSorting()
            sorting.SetToStandard(db)
            sorting.SubSetDatabaseDefaults(db)
            ' The set definition id and property index are looked up again here. They are the same
            ' pair the width column uses, so the sort follows the ACAWidth values.
            Dim propSetDefId As ObjectId = findPropertySetDef("ACADoorObjects")
            Dim propertyDefId As Integer = findPropertyDef(propSetDefId, "ACAWidth")
            sorting.SetColumn(propSetDefId, propertyDefId, False)
            sorting.SortOrder = SortOrder.Descending
            tableSortings.Add(sorting)

            ' Set the title of the table style.
            tableStyle.Title = "ACA Schedule Table"

            ' Title height is twice that of the original value
            Dim titleFormat As ScheduleTableCellFormat = tableStyle.TitleFormat
            ' The existing height is read and doubled, so a standard title height of 0.25 becomes
            ' 0.5.
            titleFormat.Height = titleFormat.Height * 2

            ' Add the new schedule table style to the DictionaryScheduleTableStyle.
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim styleDict As New DictionaryScheduleTableStyle(db)
                ' Returning inside the Using disposes the transaction without commit, and the
                ' configured style is never stored.
                If styleDict.Has(styleName, tr) Then
                    ed.WriteMessage("error - the schedule table style with the given name already exists: " + styleName + vbCrLf)
                    Return
                Else
                    ' The style is added to the dictionary and then handed to the transaction, so
                    ' a failure before Commit removes it again.
                    styleDict.AddNewRecord(styleName, tableStyle)
                    tr.AddNewlyCreatedDBObject(tableStyle, True)
                End If
                tr.Commit()
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage("error in CreateScheduleTableStyle: " + ex.ToString() + vbCrLf)
            Return
        End Try

        ed.WriteMessage("schedule table style " + styleName + " is successfully created." + vbCrLf)
    End Sub

    ''' <summary>
    ''' The column is set up as a property-value column before the lookups run. It is returned only
    ''' when both the set definition and the property resolve, and its heading is the property's
    ''' name.
    ''' </summary>
    Private Function createColumn(ByVal propSetDefName As String, ByVal propDefName As String) As ScheduleTableStyleColumn
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim column As ScheduleTableStyleColumn

        Try
            column = New ScheduleTableStyleColumn()
            column.SetToStandard(db)
            column.SubSetDatabaseDefaults(db)
            column.ColumnType = ScheduleTableStyleColumnType.PropertyValue

            ' A missing definition, or an exception inside findPropertySetDef, both come back as
            ' the null ObjectId.
            Dim propSetDefId As ObjectId = findPropertySetDef(propSetDefName) 'might return empty
            If propSetDefId = ObjectId.Null Then
                Return Nothing
            End If

            ' The id is the property's index in the set definition's Definitions collection, and a
            ' negative value means it was not found.
            Dim Id As Integer = findPropertyDef(propSetDefId, propDefName)
            If Id < 0 Then
                Return Nothing
            End If

            column.PropertySetDefinitionId = propSetDefId
            column.PropertyId = Id
            column.Heading = propDefName
            Return column

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage("error in CreateColumn: " + ex.ToString() + vbCrLf)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Follows the same pattern as findScheduleTableStyle. Existence is checked inside a short
    ''' transaction, GetAt runs afterwards, and the null id is returned on a missing name or a
    ''' runtime exception.
    ''' </summary>
    Private Function findPropertySetDef(ByVal propSetDefName As String) As ObjectId
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim propSetDefId As New ObjectId()

        Try
            Dim dictPropSetDefs As New DictionaryPropertySetDefinitions(db)

            Using tr As Transaction = db.TransactionManager.StartTransaction()
                If Not dictPropSetDefs.Has(propSetDefName, tr) Then
                    ed.WriteMessage("cannot find property set definition: " + propSetDefName + vbCrLf)
                    Return propSetDefId
                End If
                tr.Commit()
            End Using

            propSetDefId = dictPropSetDefs.GetAt(propSetDefName)

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage("error in findPropertySetDef: " + ex.ToString() + vbCrLf)
        End Try

        Return propSetDefId
    End Function

    ''' <summary>
    ''' Returns -1 unless IndexOf finds the name. A failing GetObject, for example on an invalid id,
    ''' is caught and also leaves -1.
    ''' </summary>
    Private Function findPropertyDef(ByVal idPropSetDef As ObjectId, ByVal propDefName As String) As Integer
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim propertyDefId As Integer = -1
        Dim pdCollection As PropertyDefinitionCollection
        Dim propSetDef As PropertySetDefinition

        Try
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                ' get the propertydefinitions collection
                propSetDef = _
                    DirectCast(tr.GetObject(idPropSetDef, OpenMode.ForRead), PropertySetDefinition)
                pdCollection = propSetDef.Definitions

                ' Get the index of the property definition
                propertyDefId = pdCollection.IndexOf(propDefName)
                If propertyDefId < 0 Then
                    ed.WriteMessage("Cannot find the property: " + propDefName + vbCrLf)
                End If
                tr.Commit()
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage("Error in findPropertyDef: " + ex.ToString() + vbCrLf)
        End Try

        Return propertyDefId
    End Function

End Class
