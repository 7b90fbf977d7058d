' Stand-in for the CAD program: loads a plug-in as NETLOAD does, opens a small sample drawing, and runs
' the plug-in's commands typed on the console. For the CAD's screen, it prints where the block references lie.
Imports System.IO
Imports System.Reflection
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.Runtime

Module Program
    Sub Main(args As String())
        Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each type In Assembly.LoadFrom(args(0)).GetExportedTypes()
            Try
                For Each method In type.GetMethods()
                    Dim command = method.GetCustomAttribute(Of CommandMethodAttribute)()
                    If command IsNot Nothing Then commands(command.GlobalName) = method
                Next
            Catch ex As FileNotFoundException
                ' The class's members need an assembly that is not here, such as WPF under Mono.
            End Try
        Next

        Dim db = SampleDrawing()
        Core.Application.DocumentManager.MdiActiveDocument = New Document(db)
        ShowBlockReferences(db)
        Do
            Console.Write("Command: ")
            Dim name = Console.ReadLine()
            If String.IsNullOrWhiteSpace(name) Then Return
            Dim method As MethodInfo = Nothing
            If Not commands.TryGetValue(name.Trim(), method) Then
                Console.WriteLine("Unknown command: " & name)
                Continue Do
            End If
            Try
                method.Invoke(If(method.IsStatic, Nothing, Activator.CreateInstance(method.DeclaringType)), Nothing)
            Catch ex As TargetInvocationException
                Console.WriteLine(vbLf & "Command failed: " & ex.InnerException.Message)
            End Try
            ShowBlockReferences(db)
        Loop
    End Sub

    ''' <summary>Model space, two named blocks, an anonymous block, an xref, a raster image, and one reference of a named block.</summary>
    Function SampleDrawing() As Database
        Dim db As New Database With {.Filename = Path.GetFullPath("Sample.dwg")}
        Using tr = db.TransactionManager.StartTransaction()
            Dim blocks As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
            Dim modelSpace As New BlockTableRecord With {.Name = "*Model_Space", .IsLayout = True}
            blocks.Add(modelSpace)
            Dim frame = blocks.Add(New BlockTableRecord With {.Name = "FRAME"})
            blocks.Add(New BlockTableRecord With {.Name = "TITLE"})
            blocks.Add(New BlockTableRecord With {.Name = "*U1"})
            blocks.Add(New BlockTableRecord With {.Name = "SITE", .PathName = "Site.dwg"})
            modelSpace.AppendEntity(New BlockReference(New Point3d(37, 58, 0), frame))

            Dim named As DBDictionary = tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForWrite)
            Dim images As New DBDictionary
            named.SetAt("ACAD_IMAGE_DICT", images)
            images.SetAt("Logo", New RasterImageDef With {.SourceFileName = "Images\Logo.png"})
            tr.Commit()
        End Using
        Return db
    End Function

    Sub ShowBlockReferences(db As Database)
        Using tr = db.TransactionManager.StartTransaction()
            Dim blocks As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            For Each recordId As ObjectId In blocks
                Dim record As BlockTableRecord = tr.GetObject(recordId, OpenMode.ForRead)
                For Each entityId As ObjectId In record
                    Dim reference = TryCast(tr.GetObject(entityId, OpenMode.ForRead), BlockReference)
                    If reference IsNot Nothing Then Console.WriteLine("Block reference {0} at {1}", reference.Handle, reference.Position)
                Next
            Next
        End Using
    End Sub
End Module
