' Stand-in for the Windows clipboard, in the global namespace so that the plug-in's Clipboard
' finds it ahead of System.Windows.Forms: there is no Windows clipboard here, and Mono's Windows
' Forms clipboard carries no images. It holds the last picture that the Excel stand-in copied.
Imports System.Drawing
Imports System.Drawing.Imaging

Public NotInheritable Class Clipboard
    Private Shared _image As Image
    Private Shared _metafile As Metafile

    Private Const EnhancedMetafile As Integer = 14

    Public Shared Sub SetImage(image As Image)
        _image = image
        _metafile = Nothing
    End Sub

    Public Shared Sub SetMetafile(metafile As Metafile)
        _metafile = metafile
        _image = Nothing
    End Sub

    Public Shared Function ContainsImage() As Boolean
        Return _image IsNot Nothing
    End Function

    ''' <summary>A copy of the picture, which its reader may dispose.</summary>
    Public Shared Function GetImage() As Image
        Return If(_image Is Nothing, Nothing, DirectCast(_image.Clone(), Image))
    End Function

    Public Shared Function Open(owner As IntPtr) As Boolean
        Return True
    End Function

    Public Shared Function IsFormatAvailable(format As Integer) As Integer
        Return If(format = EnhancedMetafile AndAlso _metafile IsNot Nothing, 1, 0)
    End Function

    ''' <summary>The handle of a copy of the enhanced metafile (format 14), which its reader may delete.</summary>
    Public Shared Function GetData(format As Integer) As IntPtr
        If format <> EnhancedMetafile OrElse _metafile Is Nothing Then Return IntPtr.Zero
        Return DirectCast(_metafile.Clone(), Metafile).GetHenhmetafile()
    End Function

    Public Shared Sub Close()
    End Sub
End Class
