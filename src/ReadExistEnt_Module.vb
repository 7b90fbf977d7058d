' Collects the ordinary blocks, external references and raster image definitions of the active
' drawing into observable collections whose items carry WPF bitmaps. ReadExistEnt walks the block
' table and then the image dictionary, wraps each entry in one of the three data classes and
' inserts it at the front of the caller's collection. getXrefBitMap supplies xref previews. The
' path helpers derive image names and the locations searched for each image file.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports System.Drawing
Imports System.IO
Imports System.Windows.Media.Imaging

''' <summary>
''' Equality compares BlockName only, and collection lookups such as Contains use it through
''' IEquatable.
''' </summary>
Public Class BlockObjectDatas
    Implements IEquatable(Of BlockObjectDatas)
    Dim n_Block As String
    Public Property BlockName() As String
        Get
            Return n_Block
        End Get
        Set(ByVal value As String)
            n_Block = value
        End Set
    End Property
    Public Overloads Function Equals(other As BlockObjectDatas) As Boolean Implements IEquatable(Of BlockObjectDatas).Equals
        Return BlockName = other.BlockName
    End Function
End Class
''' <summary>
''' Every property set raises PropertyChanged, even when the value is unchanged, so a bound view
''' refreshes on each assignment. Equality compares XrefName only.
''' </summary>
Public Class XrefObjectDatas
    Implements IEquatable(Of XrefObjectDatas), ComponentModel.INotifyPropertyChanged
    Dim n_Xref As String
    Public Property XrefName() As String
        Get
            Return n_Xref
        End Get
        Set(ByVal value As String)
            n_Xref = value
            NotifyPropertyChanged("XrefName")
        End Set
    End Property
    Dim n_fullImage As String
    Public Property FullName() As String
        Get
            Return n_fullImage
        End Get
        Set(ByVal value As String)
            n_fullImage = value
            NotifyPropertyChanged("FullName")
        End Set
    End Property

    Dim n_bitmap As BitmapImage
    Public Property BitMap() As BitmapImage
        Get
            Return n_bitmap
        End Get
        Set(ByVal value As BitmapImage)
            n_bitmap = value
            NotifyPropertyChanged("BitMap")
        End Set
    End Property
    Public Overloads Function Equals(other As XrefObjectDatas) As Boolean Implements IEquatable(Of XrefObjectDatas).Equals
        Return XrefName = other.XrefName
    End Function
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

End Class
''' <summary>
''' Shaped like XrefObjectDatas, but equality compares FullName, so images sharing a short ImageName
''' from different folders stay distinct.
''' </summary>
Public Class ImageObjectDatas
    Implements IEquatable(Of ImageObjectDatas), ComponentModel.INotifyPropertyChanged
    Dim n_Image As String
    Public Property ImageName() As String
        Get
            Return n_Image
        End Get
        Set(ByVal value As String)
            n_Image = value
            NotifyPropertyChanged("ImageName")
        End Set
    End Property
    Dim n_fullImage As String
    Public Property FullName() As String
        Get
            Return n_fullImage
        End Get
        Set(ByVal value As String)
            n_fullImage = value
            NotifyPropertyChanged("FullName")
        End Set
    End Property
    Dim n_bitmap As BitmapImage
    Public Property BitMap() As BitmapImage
        Get
            Return n_bitmap
        End Get
        Set(ByVal value As BitmapImage)
            n_bitmap = value
            NotifyPropertyChanged("BitMap")
        End Set
    End Property
    Public Overloads Function Equals(other As ImageObjectDatas) As Boolean Implements IEquatable(Of ImageObjectDatas).Equals
        Return FullName = other.FullName
    End Function
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class
Module ReadExistEnt_Module
    Public Function getXrefBitMap(acBlkTblRec As BlockTableRecord) As BitmapImage
        If acBlkTblRec.HasPreviewIcon = True Then
            getXrefBitMap = New BitmapImage
            Using ms As New MemoryStream
                ' Each read of PreviewIcon gives a new GDI bitmap, which is disposed once saved.
                Using icon As Bitmap = acBlkTblRec.PreviewIcon
                    icon.Save(ms, Imaging.ImageFormat.Bmp)
                End Using
                ' Save leaves the stream at its end; without rewinding, the decoder would read
                ' nothing.
                ms.Position = 0
                getXrefBitMap.BeginInit()
                getXrefBitMap.StreamSource = ms
                ' OnLoad decodes the whole image at EndInit, which is needed because the stream is
                ' disposed as soon as the Using block ends.
                getXrefBitMap.CacheOption = BitmapCacheOption.OnLoad
                getXrefBitMap.EndInit()
            End Using
        Else
            ' An empty BitmapImage with no source is returned rather than Nothing, so every xref
            ' item gets a bitmap object.
            getXrefBitMap = New BitmapImage
        End If
    End Function

    ''' <summary>
    ''' Joins two paths without validating characters. Either part empty returns the other, and a
    ''' second part starting with a slash or with a colon at index 1 is returned alone. Example:
    ''' C:\dwg and img\a.png give C:\dwg\img\a.png, while C: and a.png give C:a.png. Nothing for
    ''' either argument throws on Length.
    ''' </summary>
    Public Function CombineWithoutCheck(path1 As String, path2 As String) As String

        If path2.Length = 0 Then
            Return path1
        End If
        If path1.Length = 0 Then
            Return path2
        End If

        If (path2.Length >= 1 And (path2(0) = "\" Or path2(0) = "/")) Or (path2.Length >= 2 AndAlso path2(1) = ":") Then
            Return path2
        End If

        Dim ch As Char = path1(path1.Length - 1)
        If ch = "\" Or ch = "/" Or ch = ":" Then
            Return path1 & path2
        End If
        Return path1 & "\" & path2
    End Function

    ''' <summary>
    ''' Returns the text after the last slash, backslash or colon, or the whole string when none
    ''' occurs. Example: C:\a\b.png gives b.png, and a trailing separator gives an empty string.
    ''' </summary>
    Public Function GetFileNameWithoutCheck(path As String) As String
        If path.Length = 0 Then
            Return path
        End If
        For num = path.Length - 1 To 0 Step -1
            Dim ch As Char = path(num)
            If ch = "\" Or ch = "/" Or ch = ":" Then
                path = path.Substring(num + 1, path.Length - num - 1)
                Return path
            End If
        Next

        Return path
    End Function

    ''' <summary>
    ''' Only the file-name part is cut at its last dot, so dots in folder names are ignored.
    ''' Example: d\x.tar.gz gives x.tar, and .png gives an empty string.
    ''' </summary>
    Public Function GetFileNameWithoutExtensionAndCheck(path As String) As String
        path = GetFileNameWithoutCheck(path)
        If path.Length = 0 Then
            Return path
        End If
        Dim i As Integer = path.LastIndexOf(".")
        If i = -1 Then
            Return path
        End If
        Return path.Substring(0, i)
    End Function

    ''' <summary>
    ''' Nothing is cleared, so a second call adds every entry again. Because each Insert goes to
    ''' index 0, later table entries end up ahead of earlier ones.
    ''' </summary>
    Public Sub ReadExistEnt(blockNameList As System.Collections.ObjectModel.ObservableCollection(Of BlockObjectDatas), xrefNameList As System.Collections.ObjectModel.ObservableCollection(Of XrefObjectDatas), imageNameList As System.Collections.ObjectModel.ObservableCollection(Of ImageObjectDatas))

        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        ' Start the transaction
        Using tr As Transaction = db.TransactionManager.StartTransaction()

            ' Open the Block table for read
            Dim blkTbl As BlockTable
            blkTbl = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            ' Open each Block table record
            For Each blkTblRecId As ObjectId In blkTbl
                ' Records are opened for write but never modified, and with no Commit the
                ' transaction is aborted when it is disposed.
                Dim blkTblRec As BlockTableRecord = DirectCast(tr.GetObject(blkTblRecId, OpenMode.ForWrite, False), BlockTableRecord)
                ' Check whether Block is from xref or overlay
                If Not blkTblRec.IsLayout AndAlso Mid(blkTblRec.Name, 1, 1) <> "*" Then


                    ' Layouts and names starting with an asterisk were skipped above; what remains
                    ' is split into xrefs and ordinary blocks.
                    If blkTblRec.IsFromExternalReference Then
                        Dim xref = New XrefObjectDatas()
                        xref.XrefName = blkTblRec.Name
                        ' When GetXrefDatabase yields Nothing, FullName stays Nothing while the
                        ' name and preview are still recorded.
                        If blkTblRec.GetXrefDatabase(True) IsNot Nothing Then
                            xref.FullName = blkTblRec.GetXrefDatabase(True).Filename
                        End If
                        xref.BitMap = getXrefBitMap(blkTblRec)
                        xrefNameList.Insert(0, xref)
                    Else
                        Dim blockData As New BlockObjectDatas()
                        blockData.BlockName = blkTblRec.Name
                        blockNameList.Insert(0, blockData)
                    End If
                End If

            Next

            ' Open the Named Objects Dictionary.
            Dim dict As DBDictionary = DirectCast(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead, False), DBDictionary)
            ' Check whether the Image Dictionary exists
            If dict.Contains("ACAD_IMAGE_DICT") Then
                ' Open the Image Dictionary
                Dim imageDict As DBDictionary = tr.GetObject(dict.GetAt("ACAD_IMAGE_DICT"), OpenMode.ForRead)
                ' Iterate the Image Dictionary
                For Each imageEntry As DBDictionaryEntry In imageDict
                    Dim id As ObjectId = imageEntry.Value
                    Dim dbObj As DBObject = tr.GetObject(id, OpenMode.ForRead)
                    If TypeOf dbObj Is RasterImageDef Then
                        ' Get the raster image definition
                        Dim imageDefinition As RasterImageDef = DirectCast(dbObj, RasterImageDef)
                        Dim imageData = New ImageObjectDatas
                        ' ImageName drops both folder and extension, while FullName keeps the
                        ' stored path unchanged.
                        imageData.ImageName = GetFileNameWithoutExtensionAndCheck(imageDefinition.SourceFileName)
                        imageData.FullName = imageDefinition.SourceFileName
                        ' The bitmap is looked for in three places in turn. First comes the stored
                        ' path as is, with a relative path resolving against the process's current
                        ' directory. Next is that path joined to the drawing's folder, and last is
                        ' the bare file name searched by the host.
                        If IO.File.Exists(imageDefinition.SourceFileName) Then
                            imageData.BitMap = New BitmapImage(New Uri(imageDefinition.SourceFileName, System.UriKind.RelativeOrAbsolute))
                        Else
                            ' For an absolute SourceFileName, CombineWithoutCheck returns it
                            ' unchanged, so this check repeats the first.
                            Dim p = CombineWithoutCheck(IO.Path.GetDirectoryName(db.Filename), imageDefinition.SourceFileName)
                            If IO.File.Exists(p) Then
                                imageData.BitMap = New BitmapImage(New Uri(p, System.UriKind.RelativeOrAbsolute))
                            Else
                                Try
                                    ' Any exception from the search or from building the image is
                                    ' swallowed. BitMap then stays Nothing, but the item is still
                                    ' added below.
                                    p = HostApplicationServices.Current.FindFile(GetFileNameWithoutCheck(imageDefinition.SourceFileName), db, FindFileHint.EmbeddedImageFile)
                                    imageData.BitMap = New BitmapImage(New Uri(p, System.UriKind.RelativeOrAbsolute))
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        imageNameList.Insert(0, imageData)
                    End If
                Next
            End If

        End Using
    End Sub
End Module
