' Lets the user pick an AEC Geo, a multi-view block reference to act as its tag, and a point, then
' moves the tag there and anchors it to the Geo. The three prompts run first, and a cancelled or
' rejected pick ends the command before any transaction starts. A single transaction then reads
' the Geo's Ecs, rewrites the tag's location and attaches an AnchorExtendedTagToEntity that
' references the Geo. Commit comes only after SetAnchor succeeds.
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System

Public Class ACANet_AnchorTag

    <CommandMethod("ACANetScheduleLabs", "AcaAddAnchorExtendedTagToEnt", CommandFlags.Modal)> _
    Public Sub addAnchorExtendedTagToEnt()
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim geoId As ObjectId
        Dim tagId As ObjectId

        ' select a geo
        Dim geoOpt As New PromptEntityOptions("Select a geo to anchor a tag")
        geoOpt.SetRejectMessage("Not a geo")
        ' With exactMatch set to False, classes derived from Geo are accepted too, so this prompt
        ' takes any Geo-based entity.
        geoOpt.AddAllowedClass(GetType(Autodesk.Aec.DatabaseServices.Geo), False)
        Dim peoRes As PromptEntityResult = ed.GetEntity(geoOpt)
        If peoRes.Status <> PromptStatus.OK Then
            ed.WriteMessage("failed to pick an geo")
            Return
        End If
        geoId = peoRes.ObjectId

        ' select a tag
        Dim tagOpt As New PromptEntityOptions("Select a tag ")
        tagOpt.SetRejectMessage("Not a tag")
        ' Here exactMatch is True, so only a MultiViewBlockReference itself is accepted and
        ' derived classes are rejected.
        tagOpt.AddAllowedClass(GetType(Autodesk.Aec.DatabaseServices.MultiViewBlockReference), True)
        Dim tagRes As PromptEntityResult = ed.GetEntity(tagOpt)
        If tagRes.Status <> PromptStatus.OK Then
            ed.WriteMessage("failed to pick a tag")
            Return
        End If
        tagId = tagRes.ObjectId

        'pick a location of a tag
        Dim pointRes As PromptPointResult = ed.GetPoint("Pick a location of the tag ")
        If pointRes.Status <> PromptStatus.OK Then
            ed.WriteMessage("failed to pick a location of the tag")
            Return
        End If


        ' transaction

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Try
                Dim geoEnt As Autodesk.Aec.DatabaseServices.Geo = _
                    DirectCast(tr.GetObject(geoId, OpenMode.ForRead), Autodesk.Aec.DatabaseServices.Geo)

                Dim matrix As Matrix3d = geoEnt.Ecs

                Dim tag As Autodesk.Aec.DatabaseServices.MultiViewBlockReference = _
                    DirectCast(tr.GetObject(tagId, OpenMode.ForWrite), Autodesk.Aec.DatabaseServices.MultiViewBlockReference)
                ' The picked point is multiplied by the inverse of the Geo's Ecs, so the location
                ' is stored relative to the Geo's frame; an Ecs that translates by (10,0,0) turns
                ' a pick at (0,0,0) into (-10,0,0).
                tag.Location = pointRes.Value.TransformBy(matrix.Inverse())

                Dim tagAnchor As New Autodesk.Aec.PropertyData.DatabaseServices.AnchorExtendedTagToEntity()
                tagAnchor.SubSetDatabaseDefaults(db)
                tagAnchor.SetToStandard(db)

                tagAnchor.ForceHorizontal = False
                ' The anchor is bound to the Geo through its id, so this must be the Geo picked
                ' earlier.
                tagAnchor.ReferencedEntityId = geoId
                tag.SetAnchor(tagAnchor)

                tr.Commit()

            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ' A runtime exception discards every change made here, including the new location.
                ed.WriteMessage("error in AddAnchorExtendedTagToEnt: " + ex.ToString() + vbCrLf)
                tr.Abort()
            End Try
        End Using
    End Sub

End Class
