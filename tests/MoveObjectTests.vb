Imports System.IO
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports Xunit

''' <summary>MoveObject on a drawing with one block reference, made the active document.</summary>
Public Class MoveObjectTests
    Private ReadOnly doc As Document
    Private ReadOnly block As BlockReference

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a fresh drawing whose
    ''' only reference is block at (37,58,0), made the shared active document that the command's
    ''' editor reads. The transaction is never committed because the stub edits objects in place.
    ''' </summary>
    Public Sub New()
        Dim db As New Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim blocks As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
            Dim modelSpace As New BlockTableRecord With {.Name = "*Model_Space", .IsLayout = True}
            block = New BlockReference(New Point3d(37, 58, 0), blocks.Add(New BlockTableRecord With {.Name = "FRAME"}))
            blocks.Add(modelSpace)
            modelSpace.AppendEntity(block)
        End Using
        doc = New Document(db)
        Core.Application.DocumentManager.MdiActiveDocument = doc
    End Sub

    ''' <summary>
    ''' The frame is a 10 by 10 square with its lower-left corner at (x,y), passed straight as WCS.
    ''' </summary>
    Private Sub MoveFrom(x As Double, y As Double, hatchMin As Point3d)
        MoveObject(block.ObjectId, hatchMin, New Point3d(x, y, 0), New Point3d(x + 10, y + 10, 0), 0, 0, 0)
    End Sub

    ''' <summary>
    ''' The answers are joined into lines that the editor reads one per prompt; a single empty
    ''' answer makes the first prompt cancel.
    ''' </summary>
    Private Sub RunMoveObjectCommand(ParamArray answers As String())
        Console.SetIn(New StringReader(String.Join(vbLf, answers)))
        Call New Commands().MoveObjectCommand()
    End Sub

    <Fact>
    Public Sub CommandMovesTheAnsweredBlockOntoTheGridCornerAndAnEmptyAnswerLeavesIt()
        RunMoveObjectCommand(block.Handle.ToString(), "25,25,3", "37,58", "47,68")
        Assert.Equal("(17,18,3)", block.Position.ToString())
        ' The lone empty answer cancels at the block prompt, so the position stays.
        RunMoveObjectCommand("")
        Assert.Equal("(17,18,3)", block.Position.ToString())
    End Sub

    <Fact>
    Public Sub CommandSnapsAlongTheAxesOfADisplacedUcs()
        ' The UCS origin moves to (100,200,0) and the block sits at the same UCS spot as in the
        ' first test, so the expected (117,218,0) is that test's (17,18) shifted by the UCS
        ' offset, with Z 0 because the hatch answer has no Z.
        doc.Editor.CurrentUserCoordinateSystem = Matrix3d.Displacement(New Vector3d(100, 200, 0))
        block.Position = New Point3d(137, 258, 0)
        RunMoveObjectCommand(block.Handle.ToString(), "25,25", "37,58", "47,68")
        Assert.Equal("(117,218,0)", block.Position.ToString())
    End Sub

    <Fact>
    Public Sub SnapsUpRightOntoTheGridCornerAtTheHatchPoint()
        block.Position = New Point3d(-3, 5, 0)
        MoveFrom(-3, 5, New Point3d(25, 25, 0))
        Assert.Equal("(17,25,0)", block.Position.ToString())
    End Sub

    <Fact>
    Public Sub ShowsAHiddenBlock()
        block.Visible = False
        MoveFrom(37, 58, New Point3d(25, 25, 0))
        Assert.True(block.Visible)
    End Sub

    <Fact>
    Public Sub ANullIdLeavesTheDrawingAsItWas()
        ' Nothing as an ObjectId is the null id.
        MoveObject(Nothing, New Point3d(25, 25, 0), New Point3d(37, 58, 0), New Point3d(47, 68, 0), 0, 0, 0)
        Assert.Equal("(37,58,0)", block.Position.ToString())
    End Sub
End Class
