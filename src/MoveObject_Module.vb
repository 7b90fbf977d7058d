' Moves the entity InsertedBlockID by the offset that carries PurpleMin onto a corner of the
' PurpleMin–PurpleMax sized grid cell holding HatchMinpoint. MoveObject works in a locked-document
' transaction. adjustMinPt snaps the corner one axis at a time through calNewValue. The snapped
' corner is read as UCS coordinates and mapped back to world to build the displacement.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.Runtime

Module MoveObject_Module
    Public Sub MoveObject(InsertedBlockID As ObjectId, HatchMinpoint As Point3d, PurpleMin As Point3d, PurpleMax As Point3d, ColumnOffset As Double, RowOffset As Double, BlockRotationAng As Double)

        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        ' Create a transaction in this database
        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                ' When the ID is null nothing is opened or changed, and the transaction is
                ' disposed without a commit.
                If InsertedBlockID <> Nothing Then
                    Dim blockref As Entity = DirectCast(tr.GetObject(InsertedBlockID, OpenMode.ForWrite), Entity)
                    If blockref.Visible = False Then
                        blockref.Visible = True
                    End If

                    ' Only the two corners are converted from world to UCS; HatchMinpoint is
                    ' passed to adjustMinPt as given.
                    Dim CornerpointofPurpleFrame_Color11_LowLeft As Point3d = PurpleMin.TransformBy(doc.Editor.CurrentUserCoordinateSystem.Inverse)
                    Dim CornerpointofPurpleFrame_Color11_UpRight As Point3d = PurpleMax.TransformBy(doc.Editor.CurrentUserCoordinateSystem.Inverse)
                    Dim newHatchMinpt As Point3d = adjustMinPt(HatchMinpoint, CornerpointofPurpleFrame_Color11_LowLeft, CornerpointofPurpleFrame_Color11_UpRight)
                    Dim newHatchMinpt_WCSCoordinate = newHatchMinpt.TransformBy(doc.Editor.CurrentUserCoordinateSystem)
                    ' The vector is measured from the world PurpleMin, so a HatchMinpoint inside
                    ' the corners' own cell gives a zero move.
                    Dim Vector As Vector3d = PurpleMin.GetVectorTo(newHatchMinpt_WCSCoordinate)

                    blockref.TransformBy(Matrix3d.Displacement(Vector))
                    tr.Commit()
                End If

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Steps newV by whole multiples of dist to the largest value not above oldV, so the result
    ''' lies in (oldV - dist, oldV]. Example: newV 37, oldV 25, dist 10 goes 37, 27, 17 and returns
    ''' 17. dist must be above zero or the loop never ends.
    ''' </summary>
    Private Function calNewValue(newV As Double, oldV As Double, dist As Double) As Double
        Dim offset = 1
        If newV < oldV Then
            offset = -1
        End If
        Do While System.Math.Abs(newV - oldV) >= dist OrElse newV > oldV
            newV -= dist * offset
        Loop

        calNewValue = newV

    End Function

    Private Function adjustMinPt(HatchMinpoint As Point3d, PurpleMin As Point3d, PurpleMax As Point3d) As Point3d

        ' Equal X or equal Y corners give a zero step, on which calNewValue never returns.
        ' Example: corners (0,0) and (100,50) with HatchMinpoint (250,70) give (200,50), keeping
        ' HatchMinpoint's Z.
        Dim mWidth = System.Math.Abs(PurpleMax.X - PurpleMin.X)
        Dim mHeight = System.Math.Abs(PurpleMax.Y - PurpleMin.Y)

        Dim pX = calNewValue(PurpleMin.X, HatchMinpoint.X, mWidth)
        Dim pY = calNewValue(PurpleMin.Y, HatchMinpoint.Y, mHeight)

        adjustMinPt = New Point3d(pX, pY, HatchMinpoint.Z)

    End Function

End Module
