' Stand-in for the CAD's EditorInput and Runtime APIs: the editor prompts on the console and reads the answer from it.
Imports System.Globalization
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry

Namespace ZwSoft.ZwCAD.EditorInput
    Public Enum PromptStatus
        OK
        Cancel
        [Error]
    End Enum

    Public Class PromptResult
        Public Property Status As PromptStatus
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Public Property ObjectId As ObjectId
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public Property Value As Point3d
    End Class

    Public Class Editor
        Public ReadOnly Property Document As Document
        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity
        Friend Sub New(document As Document)
            Me.Document = document
        End Sub

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Write(message, parameter)
        End Sub

        ''' <summary>Takes the entity's handle, in hexadecimal.</summary>
        Public Function GetEntity(message As String) As PromptEntityResult
            Dim result As New PromptEntityResult With {.Status = PromptStatus.Error}
            Dim answer = Prompt(message, result)
            Dim value As Long
            If answer IsNot Nothing AndAlso Long.TryParse(answer, NumberStyles.HexNumber, CultureInfo.InvariantCulture, value) Then
                result.ObjectId = Document.Database.GetObjectId(False, New Handle(value), 0)
                If TypeOf result.ObjectId.Target Is Entity Then result.Status = PromptStatus.OK
            End If
            Return result
        End Function

        ''' <summary>Takes x,y or x,y,z; Z is 0 when left out.</summary>
        Public Function GetPoint(message As String) As PromptPointResult
            ' An answer that is not two or three numbers gives Error at once, where the real
            ' editor reports an invalid point and prompts again.
            Dim result As New PromptPointResult With {.Status = PromptStatus.Error}
            Dim answer = Prompt(message, result)
            Dim parts = If(answer, "").Split(","c)
            Dim c(2) As Double
            Dim read = answer IsNot Nothing AndAlso parts.Length >= 2 AndAlso parts.Length <= 3
            For i = 0 To parts.Length - 1
                read = read AndAlso Double.TryParse(parts(i), NumberStyles.Float, CultureInfo.InvariantCulture, c(i))
            Next
            If read Then
                result.Value = New Point3d(c(0), c(1), c(2))
                result.Status = PromptStatus.OK
            End If
            Return result
        End Function

        ''' <summary>Prints the prompt and reads the answer; an empty answer or the end of input cancels and gives Nothing.</summary>
        Private Function Prompt(message As String, result As PromptResult) As String
            Console.Write(message)
            Dim answer = Console.ReadLine()
            If String.IsNullOrWhiteSpace(answer) Then
                result.Status = PromptStatus.Cancel
                Return Nothing
            End If
            Return answer.Trim()
        End Function
    End Class
End Namespace

Namespace ZwSoft.ZwCAD.Runtime
    ''' <summary>Marks a public method as a command of the given name.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace
