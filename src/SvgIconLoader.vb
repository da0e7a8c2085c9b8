Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Svg

Public NotInheritable Class SvgIconLoader
    ''' <summary>
    ''' Keys combine path and size and ignore case; every caller with the same key gets the same
    ''' Bitmap instance, which stays cached for the life of the process.
    ''' </summary>
    Private Shared ReadOnly Cache As New ConcurrentDictionary(Of String, Bitmap)(StringComparer.OrdinalIgnoreCase)

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    Private Sub New()
    End Sub

    Public Shared Function LoadBitmap(svgPath As String, size As Integer) As Bitmap
        Dim key = $"{svgPath}|{size}"
        ' Under concurrent calls for the same key, ConcurrentDictionary may run this factory more
        ' than once but stores only one result.
        Return Cache.GetOrAdd(key, Function(unusedKey)
            Dim document = SvgDocument.Open(svgPath)
            ' Width and height are both set to size, so the rendered bitmap is a size-by-size
            ' square.
            document.Width = CType(CSng(size), SvgUnit)
            document.Height = CType(CSng(size), SvgUnit)
            document.ShapeRendering = SvgShapeRendering.Auto
            Return document.Draw()
        End Function)
    End Function

    Public Shared Function CreateIcon(bitmap As Bitmap) As Icon
        ' GetHicon creates an unmanaged icon handle, and the Icon returned is a clone made from
        ' it, so Finally can destroy the handle even if cloning throws.
        Dim iconHandle = bitmap.GetHicon()
        Try
            Return CType(Icon.FromHandle(iconHandle).Clone(), Icon)
        Finally
            DestroyIcon(iconHandle)
        End Try
    End Function
End Class
