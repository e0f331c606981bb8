' Provides Icon objects for display. A file's small shell icon comes from SHGetFileInfo, and when
' the shell returns no handle the embedded NoFile.ico resource is used instead. The application
' icon is whatever object the shared AppIcon field holds.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Reflection

Public Class IconHelper

    Friend Shared AppIcon

    Private Class Win32
        Public Declare Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfo" (ByVal pszPathAs As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbSizeFileInfo As Integer, ByVal uFlags As Integer) As Integer
        Public Const SHGFI_ICON = &H100
        Public Const SHGFI_LARGEICON = 0
        Public Const SHGFI_SMALLICON = &H1
    End Class

    ''' <summary>
    ''' The layout must match the shell's SHFILEINFO: the fixed-length 260- and 80-character strings
    ''' are marshaled inline, and Marshal.SizeOf(fi) passes that total size as cbSizeFileInfo.
    ''' </summary>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr ' : icon
        Public iIcon As Integer ' : icoIndex
        Public dwAttributes As UInteger ' : SFGAO_ flagsvalue
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
        Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
        Public szTypeName As String
    End Structure


    Public Shared Function GetIcon(ByVal file As String) As Icon
        Dim fi As New SHFILEINFO

        ' Asks the shell for the small icon. A path the shell cannot query gets no handle, and
        ' then the no-file icon.
        Win32.SHGetFileInfo(file, 0, fi, Marshal.SizeOf(fi), Win32.SHGFI_ICON Or Win32.SHGFI_SMALLICON)
        If fi.hIcon = IntPtr.Zero Then Return GetNoFileIcon()
        Return System.Drawing.Icon.FromHandle(fi.hIcon)
    End Function

    Public Shared Function GetNoFileIcon() As Icon
        Dim a As Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim result As Icon
        ' The name must match the resource's full manifest name, which is the assembly's root
        ' namespace followed by the file name.
        Dim stream As System.IO.Stream = a.GetManifestResourceStream("Telvetia.UAC.UI.NoFile.ico")
        result = New Icon(stream)
        ' The stream is closed only after the Icon has been built from it.
        stream.Close()
        Return result
    End Function

    Public Shared Function GetAppIcon() As Icon
        ' This returns Nothing while AppIcon is unset; any non-Icon value in the field would make
        ' the conversion throw.
        Return CType(AppIcon, Icon)
    End Function


End Class
