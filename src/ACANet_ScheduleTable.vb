' Builds a schedule table in model space that lists door objects. The table gets the style named
' ACAScheduleTableStyle through findScheduleTableStyle. One transaction then appends the table
' through AddToModelSpaceAndTransaction and collects door ids through selectDoors. The table is
' given that selection, placed at the origin with scale 10, and committed. Both helpers work
' inside the caller's transaction, so the table and its settings are kept or dropped together.
' findScheduleTableStyle hands back a null ObjectId when the style is missing or the lookup
' throws.
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System

Public Class ACANet_ScheduleTable

    <CommandMethod("ACANetScheduleLabs", "AcaCreateScheduleTable", CommandFlags.Modal)> _
    Public Sub createScheduleTable()
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim newTable As ScheduleTable
        Dim selection As ObjectIdCollection

        Try
            newTable = New ScheduleTable()
            newTable.SetToStandard(db)
            newTable.SetDatabaseDefaults(db)
            newTable.SetDefaultLayer()

            ' If the style is not found, StyleId receives the null ObjectId that
            ' findScheduleTableStyle returns.
            newTable.StyleId = findScheduleTableStyle("ACAScheduleTableStyle")

            Using tr As Transaction = db.TransactionManager.StartTransaction()
                AddToModelSpaceAndTransaction(newTable, db, tr)
                ' Doors are collected after the table has been appended, and the table is skipped
                ' because its class name is not AecDbDoor.
                selection = selectDoors(db, tr)
                newTable.SetSelectionSet(selection, New ObjectIdCollection())
                newTable.AutomaticUpdate = True
                newTable.Location = New Point3d(0, 0, 0)
                newTable.Scale = 10
                tr.Commit()
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Leaving the Using block without Commit disposes the transaction, so the appended
            ' table and its settings are discarded.
            ed.WriteMessage("failed to create a schedule table." + vbCrLf)
            Return
        End Try

        ed.WriteMessage("schedule table is successfully created." + vbCrLf)
    End Sub

    Private Function findScheduleTableStyle(ByVal styleName As String) As ObjectId
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim stylesDict As DictionaryScheduleTableStyle
        Dim styleId As New ObjectId()

        Try
            stylesDict = New DictionaryScheduleTableStyle(db)
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                ' Only existence is checked here. Returning inside the Using disposes the
                ' transaction uncommitted, which is harmless because nothing was changed.
                If Not stylesDict.Has(styleName, tr) Then
                    ed.WriteMessage("cannot find a schedule table style: " + styleName + vbCrLf)
                    Return styleId ' empty styleId
                End If
                tr.Commit()
            End Using
            ' GetAt runs after the transaction has closed, and only for a name that Has confirmed.
            styleId = stylesDict.GetAt(styleName)

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage("error in findScheduleTableStyle: " + ex.ToString() + vbCrLf)
        End Try

        Return styleId
    End Function
   
    ''' <summary>
    ''' The entity must be new and not yet in a database. AddNewlyCreatedDBObject gives the caller's
    ''' transaction ownership of it, so an abort removes it again. On a runtime exception this
    ''' prints a message and returns False.
    ''' </summary>
    Public Function AddToModelSpaceAndTransaction(ByRef ent As Autodesk.AutoCAD.DatabaseServices.Entity, ByRef db As Database, ByRef tr As Transaction) As Boolean
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        Try
            'Open the Block table record for read
            'set idbtr to modelspace
            Dim bt As BlockTable = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim btr As BlockTableRecord = _
                 DirectCast(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite),  _
                  BlockTableRecord)

            'add new entity to btr
            btr.AppendEntity(ent)

            'add db object to tr
            tr.AddNewlyCreatedDBObject(ent, True)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage("Exception in AddToDbAndTransaction: " + ex.Message)
            Return False
        End Try

        Return True
    End Function

    Public Function selectDoors(ByRef db As Database, ByRef tr As Transaction) As ObjectIdCollection
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim selection = New ObjectIdCollection()

        'open modelspace blocktabelrecord
        Dim bt As BlockTable = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
        Dim btr As BlockTableRecord = _
            DirectCast(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), _
                       BlockTableRecord)

        'iterates through all objects in the modelspace, prints their class names 
        'and collects all objects of class name 'AecDbDoor'
        For Each objId As ObjectId In btr
            ed.WriteMessage("Name = " + objId.ObjectClass.Name + vbCrLf)
            ' Entities are matched on their runtime class name without being opened. An empty
            ' model space gives an empty collection, and every entity's class name is printed
            ' along the way.
            If (objId.ObjectClass.Name = "AecDbDoor") Then
                selection.Add(objId)
            End If
        Next

        Return selection
    End Function
End Class
