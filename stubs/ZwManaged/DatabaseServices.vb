' Stand-in for the CAD's DatabaseServices API: an in-memory drawing whose objects are handed out live by ObjectId.
Imports System.Drawing
Imports System.IO
Imports ZwSoft.ZwCAD.Geometry

Namespace ZwSoft.ZwCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum FindFileHint
        EmbeddedImageFile
        XRefDrawing
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    ''' <summary>Names one object of a drawing; Nothing is the null id.</summary>
    Public Structure ObjectId
        Friend ReadOnly Target As DBObject
        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target Is b.Target
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target IsNot b.Target
        End Operator
    End Structure

    Public MustInherit Class DBObject
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Handle As Handle
        Public ReadOnly Property ObjectId As New ObjectId(Me)

        ''' <summary>Gives the object a handle in db, where Database.GetObjectId finds it.</summary>
        Friend Function AddTo(db As Database) As ObjectId
            _Database = db
            _Handle = New Handle(db.Objects.Count + 1)
            db.Objects.Add(_Handle.Value, Me)
            Return ObjectId
        End Function
    End Class

    Public Class Database
        Friend ReadOnly Objects As New Dictionary(Of Long, DBObject)
        Public Property Filename As String = ""
        Public ReadOnly Property TransactionManager As New TransactionManager
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId

        Public Sub New()
            _BlockTableId = New BlockTable().AddTo(Me)
            _NamedObjectsDictionaryId = New DBDictionary().AddTo(Me)
        End Sub

        ''' <summary>
        ''' createIfNotFound and identifier are ignored, and an unknown handle gives the null id in
        ''' this stub, whereas the real Database throws for it.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim found As DBObject = Nothing
            Objects.TryGetValue(objHandle.Value, found)
            Return New ObjectId(found)
        End Function
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    ''' <summary>Objects are edited in place, so there is nothing to write back or roll back.</summary>
    Public Class Transaction
        Implements IDisposable
        ''' <summary>
        ''' The mode is ignored and the live object comes back, so writing to an object opened
        ''' ForRead does not fail here, and the null id gives Nothing, where the real transaction
        ''' throws in both cases.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.Target
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return id.Target
        End Function
        Public Sub Commit()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class BlockTable
        Inherits DBObject
        Implements IEnumerable
        Private ReadOnly records As New List(Of ObjectId)
        ''' <summary>
        ''' Names are not checked, so a duplicate is added, which the real BlockTable rejects.
        ''' </summary>
        Public Function Add(value As BlockTableRecord) As ObjectId
            records.Add(value.AddTo(Database))
            Return value.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return records.GetEnumerator()
        End Function
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable
        Private ReadOnly entities As New List(Of ObjectId)
        Public Property Name As String
        Public Property IsLayout As Boolean
        ''' <summary>The referenced drawing's file; empty for a block of this drawing.</summary>
        Public Property PathName As String = ""
        Private icon As Bitmap
        ''' <summary>Each read hands out a new copy of the preview, which the caller disposes.</summary>
        Public Property PreviewIcon As Bitmap
            Get
                Return If(icon Is Nothing, Nothing, New Bitmap(icon))
            End Get
            Set(value As Bitmap)
                icon = value
            End Set
        End Property

        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return PathName <> ""
            End Get
        End Property
        Public ReadOnly Property HasPreviewIcon As Boolean
            Get
                Return icon IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' The real call gives the loaded xref drawing; this stub gives a new empty Database with
        ''' only Filename set, and Nothing when the file is not found, whatever includeUnresolved
        ''' says.
        ''' </summary>
        Public Function GetXrefDatabase(includeUnresolved As Boolean) As Database
            Try
                Return New Database With {.Filename = HostApplicationServices.Current.FindFile(PathName, Database, FindFileHint.XRefDrawing)}
            Catch ex As FileNotFoundException
                Return Nothing
            End Try
        End Function
        Public Function AppendEntity(entity As Entity) As ObjectId
            entities.Add(entity.AddTo(Database))
            Return entity.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return entities.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Holds only the value; the real entry also carries its Key.
    ''' </summary>
    Public Structure DBDictionaryEntry
        Public ReadOnly Value As ObjectId
        Public Sub New(value As ObjectId)
            Me.Value = value
        End Sub
    End Structure

    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable
        Private ReadOnly entries As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
        Public Function Contains(searchKey As String) As Boolean
            Return entries.ContainsKey(searchKey)
        End Function
        Public Function GetAt(entryName As String) As ObjectId
            Return entries(entryName)
        End Function
        Public Function SetAt(searchKey As String, newValue As DBObject) As ObjectId
            entries(searchKey) = newValue.AddTo(Database)
            Return newValue.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return entries.Values.Select(Function(id) New DBDictionaryEntry(id)).GetEnumerator()
        End Function
    End Class

    Public Class RasterImageDef
        Inherits DBObject
        Public Property SourceFileName As String
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Visible As Boolean = True
        Public MustOverride Sub TransformBy(transform As Matrix3d)
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        ''' <summary>The block's definition is not kept: nothing here draws it.</summary>
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
        End Sub
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
    End Class

    Public Class HostApplicationServices
        Public Shared ReadOnly Property Current As New HostApplicationServices
        ''' <summary>Looks for fileName in the drawing's folder, then in the working folder.</summary>
        Public Function FindFile(fileName As String, database As Database, hint As FindFileHint) As String
            For Each folder In {Path.GetDirectoryName(database.Filename), Environment.CurrentDirectory}
                Dim found = Path.Combine(folder, fileName)
                If File.Exists(found) Then Return Path.GetFullPath(found)
            Next
            Throw New FileNotFoundException("File not found.", fileName)
        End Function
    End Class
End Namespace
