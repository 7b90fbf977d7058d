Imports System.Collections.ObjectModel
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.Runtime

''' <summary>
''' The commands that the CAD calls: the plug-in's start.
''' </summary>
Public Class Commands
    ''' <summary>
    ''' Lists each block, xref and image that ReadExistEnt adds to the three collections, with the
    ''' file for xrefs and images.
    ''' </summary>
    <CommandMethod("READEXISTENT")>
    Public Sub ReadExistEntCommand()
        Dim blocks As New ObservableCollection(Of BlockObjectDatas)
        Dim xrefs As New ObservableCollection(Of XrefObjectDatas)
        Dim images As New ObservableCollection(Of ImageObjectDatas)
        ReadExistEnt(blocks, xrefs, images)

        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        For Each block In blocks
            ed.WriteMessage(vbLf & "Block: {0}", block.BlockName)
        Next
        For Each xref In xrefs
            ed.WriteMessage(vbLf & "Xref: {0}, file {1}", xref.XrefName, xref.FullName)
        Next
        For Each image In images
            ed.WriteMessage(vbLf & "Image: {0}, file {1}", image.ImageName, image.FullName)
        Next
        ' Each message starts with a line feed, so this one ends the last line.
        ed.WriteMessage(vbLf)
    End Sub

    <CommandMethod("MOVEOBJECT")>
    Public Sub MoveObjectCommand()
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim block = ed.GetEntity(vbLf & "Select the inserted block (handle): ")
        ' Each prompt is checked before the next is asked. A cancel or an unreadable answer
        ' returns at once, MoveObject never runs, and the drawing stays as it was.
        If block.Status <> PromptStatus.OK Then Return
        Dim hatchMin = ed.GetPoint(vbLf & "Lower-left point of the hatch: ")
        If hatchMin.Status <> PromptStatus.OK Then Return
        Dim frameMin = ed.GetPoint(vbLf & "Lower-left corner of the frame: ")
        If frameMin.Status <> PromptStatus.OK Then Return
        Dim frameMax = ed.GetPoint(vbLf & "Upper-right corner of the frame: ")
        If frameMax.Status <> PromptStatus.OK Then Return

        ' Picked points are UCS points; MoveObject takes the frame's corners in WCS.
        Dim ucs As Matrix3d = ed.CurrentUserCoordinateSystem
        ' Only the frame corners are transformed; the hatch point goes as picked. With the UCS
        ' displaced by (100,200,0), the frame answers 37,58 and 47,68 become (137,258,0) and
        ' (147,268,0), and the tests expect the block at (117,218,0).
        MoveObject(block.ObjectId, hatchMin.Value, frameMin.Value.TransformBy(ucs), frameMax.Value.TransformBy(ucs), 0, 0, 0)
    End Sub
End Class
