' Stand-in for the CAD's ApplicationServices API: the open documents, of which one is active.
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput

Namespace ZwSoft.ZwCAD.ApplicationServices
    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Public Sub New(database As Database)
            Me.Database = database
            Editor = New Editor(Me)
        End Sub
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    ''' <summary>One command at a time runs here, so the lock guards nothing.</summary>
    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class
End Namespace

Namespace ZwSoft.ZwCAD.ApplicationServices.Core
    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class
End Namespace
