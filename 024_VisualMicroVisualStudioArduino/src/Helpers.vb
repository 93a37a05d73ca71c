' Prepares custom icons for commands the add-in places on Visual Studio menus. AddCommandWithicon
' registers a named command, adds its button to a popup menu and passes the bitmap to
' SetControlPicture. SetControlPicture reworks the bitmap into a 16×16 24-bit image, turns it into
' an OLE picture through ImageConverter and assigns it to the button. The rework replaces the
' background, guessed from the corners, with a fixed menu color and moves real pixels of that
' color by one red step. Helpers for loading images from icon, executable or picture files through
' shell32 and oleaut32 sit alongside.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Class AddInIconUtils
    ''' <summary>
    ''' Fixed menu color that SetControlPicture passes to PrepareImage as the transparent color.
    ''' </summary>
    Private Shared VS_MENUCOLOR As Color = Color.FromArgb(236, 233, 216)

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr ' : icon 
        Public iIcon As Integer ' : icoIndex 
        Public dwAttributes As Integer ' : SFGAO_ flags 
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)> Public szDisplayName As Char()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=80)> Public szTypeName As Char()
    End Structure

    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    <DllImport("oleaut32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Friend Shared Function OleLoadPictureFile(ByVal fileName As Object, <MarshalAs(UnmanagedType.IDispatch)> ByRef iPictureDisp As Object) As Integer
    End Function

    ''' <summary>
    ''' Registers the command with status Supported plus Enabled, picture-and-text style and button
    ''' type. Because the two status flags are distinct bits, adding them equals Or. It then inserts
    ''' the command's control at position 1 of the popup's command bar and replaces the built-in
    ''' picture with the given bitmap.
    ''' </summary>
    Public Shared Function AddCommandWithicon(ByVal root As EnvDTE80.Commands2, ByVal menuToAddTo As Microsoft.VisualStudio.CommandBars.CommandBarPopup, ByVal name As String, ByVal buttonText As String, ByVal buttonDescription As String, ByVal iconFile As Bitmap, ByVal addInInstance As EnvDTE.AddIn) As EnvDTE.Command
        Dim command As EnvDTE.Command
        Dim contextUIGUIDs As Object() = Nothing

        command = root.AddNamedCommand2(addInInstance, name, buttonText, buttonDescription, True, 59, contextUIGUIDs, CInt(EnvDTE.vsCommandStatus.vsCommandStatusSupported) + CInt(EnvDTE.vsCommandStatus.vsCommandStatusEnabled), EnvDTE80.vsCommandStyle.vsCommandStylePictAndText, EnvDTE80.vsCommandControlType.vsCommandControlTypeButton)
        Dim button As Microsoft.VisualStudio.CommandBars.CommandBarButton = CType(command.AddControl(menuToAddTo.CommandBar, 1), Microsoft.VisualStudio.CommandBars.CommandBarButton)
        SetControlPicture(button, iconFile)
        Return command
    End Function

    ''' <summary>
    ''' Picks the background color by comparing corners in a chain: top-left with top-right,
    ''' top-right with bottom-left, and bottom-left with bottom-right. It returns the color of the
    ''' first pair that matches. With corners A, B, A, C no pair matches, so bottom-right C is
    ''' returned.
    ''' </summary>
    Private Shared Function guessTransparentColor(ByVal bitmap As Bitmap) As Color
        Dim cornerColor As Color = bitmap.GetPixel(0, 0)

        Dim cornerColor2 As Color = bitmap.GetPixel(bitmap.Width - 1, 0)
        Dim cornerColor3 As Color = bitmap.GetPixel(0, bitmap.Height - 1)
        Dim cornerColor4 As Color = bitmap.GetPixel(bitmap.Width - 1, bitmap.Height - 1)

        If cornerColor = cornerColor2 Then
            Return cornerColor
        End If
        If cornerColor2 = cornerColor3 Then
            Return cornerColor2
        End If
        If cornerColor3 = cornerColor4 Then
            Return cornerColor3
        End If

        Return cornerColor4
    End Function

    ' conditions the images for the menu.
    ' if the color in the image is the background color, then visual studio regards it as transparent when the item is highlighted
    ' so we need to remap the color by +/- 1 to ensure that all parts of the image are visible.
    Protected Shared Function PrepareImage(ByVal image As System.Drawing.Image, ByVal transparentColor As Color) As Bitmap

        Dim inputBitmap As New Bitmap(image)
        ' The output is always 16×16 whatever the input size: larger images are cropped to their
        ' top-left corner, and smaller ones are padded.
        Dim outputBitmap As New Bitmap(16, 16, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

        Dim cornerColor As Color = guessTransparentColor(inputBitmap)

        For x As Integer = 0 To outputBitmap.Width - 1
            For y As Integer = 0 To outputBitmap.Height - 1
                ' Pixels outside a smaller input take the corner color, so they end up as the
                ' transparent color.
                Dim pixelColor As Color = cornerColor
                If x < inputBitmap.Width AndAlso y < inputBitmap.Height Then pixelColor = inputBitmap.GetPixel(x, y)
                ' The corner test uses the colour as read, alpha included.
                Dim isCorner As Boolean = (pixelColor = cornerColor)
                ' Alpha is forced to 255 before the comparison with transparentColor, because the
                ' 24-bit output stores no alpha.
                pixelColor = Color.FromArgb(255, pixelColor)
                If Not isCorner AndAlso pixelColor <> transparentColor Then
                    outputBitmap.SetPixel(x, y, pixelColor)
                ElseIf Not isCorner Then
                    ' A pixel that matches the menu color is moved by one red step so that it
                    ' stays visible. For example, (236, 233, 216) becomes (235, 233, 216), and a
                    ' red value of 0 goes up to 1 instead.
                    If pixelColor.R > 0 Then
                        pixelColor = Color.FromArgb(pixelColor.R - 1, pixelColor.G, pixelColor.B)
                    Else
                        pixelColor = Color.FromArgb(pixelColor.R + 1, pixelColor.G, pixelColor.B)
                    End If
                    outputBitmap.SetPixel(x, y, pixelColor)
                Else
                    outputBitmap.SetPixel(x, y, transparentColor)
                End If
            Next
        Next

        inputBitmap.Dispose()
        Return outputBitmap
    End Function

    ' calculates the mask
    Protected Shared Function PrepareMask(ByVal image As System.Drawing.Image) As Bitmap
        Dim inputBitmap As New Bitmap(image)
        Dim outputBitmap As New Bitmap(16, 16, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

        Dim cornerColor As Color = guessTransparentColor(inputBitmap)

        For x As Integer = 0 To image.Width - 1
            For y As Integer = 0 To image.Height - 1
                Dim original As Color = inputBitmap.GetPixel(x, y)
                Dim maskColor As Color = If((original = cornerColor) OrElse (original.A < 255), Color.White, Color.Black)
                outputBitmap.SetPixel(x, y, maskColor)
            Next
        Next

        inputBitmap.Dispose()
        Return outputBitmap
    End Function

    ''' <summary>
    ''' Asks the shell for the file's small 16×16 icon, clones it, and then releases the
    ''' shell-allocated handle with DestroyIcon.
    ''' </summary>
    Protected Shared Function GetIconFromFile(ByVal path As String) As Icon
        Dim fi As New SHFILEINFO()

        Const SHGFI_ICON As Integer = &H100
        Const SHGFI_LARGEICON As Integer = &H0 ' 32 x 32 pixel
        Const SHGFI_SMALLICON As Integer = &H1 ' 16 x 16 pixel
        Const SHGFI_USEFILEATTRIBUTES As Integer = &H10
        ' When the path does not exist, SHGFI_USEFILEATTRIBUTES with attribute &H80 asks the
        ' shell for the icon by file type, so the path need not exist.
        Dim flags As Integer = SHGFI_ICON Or SHGFI_SMALLICON
        If Not System.IO.File.Exists(path) Then flags = flags Or SHGFI_USEFILEATTRIBUTES
        ' &H80 is the Win32 normal-file attribute.
        SHGetFileInfo(path, &H80, fi, Marshal.SizeOf(fi), flags)
        Dim result As Icon = CType(Icon.FromHandle(fi.hIcon).Clone(), Icon)
        DestroyIcon(fi.hIcon)
        Return result
    End Function

    ''' <summary>
    ''' Converts the bitmap into the 16×16 menu image and assigns it as the button's picture through
    ''' the _CommandBarButton interface.
    ''' </summary>
    Public Shared Sub SetControlPicture(ByVal button As Microsoft.VisualStudio.CommandBars.CommandBarButton, ByVal picture As Bitmap)
        Dim output As Bitmap = PrepareImage(picture, VS_MENUCOLOR)
        Dim mask As Bitmap = PrepareMask(output)
        Dim picture_ As Object = CreatePictureDisp(output)
        Dim controlVS As Microsoft.VisualStudio.CommandBars._CommandBarButton = CType(button, Microsoft.VisualStudio.CommandBars._CommandBarButton)
        controlVS.Picture = CType(picture_, stdole.StdPicture)
        mask.Dispose()
        output.Dispose()
    End Sub

    ''' <summary>
    ''' Chooses the loader by the end of the lower-cased path. Paths ending in .exe or .ico use the
    ''' shell icon (16×16); anything else uses Bitmap.FromFile with embedded color management turned
    ''' on.
    ''' </summary>
    Protected Shared Function GetImageFromAnyFormat(ByVal path As String) As System.Drawing.Image
        Dim extension As String = path.ToLower()
        If extension.EndsWith(".exe") OrElse extension.EndsWith(".ico") Then
            Return GetIconFromFile(path).ToBitmap()
        Else
            Return Bitmap.FromFile(path, True)
        End If
    End Function

    ''' <summary>
    ''' Loads picture from file. Works with bmp, gif, ico, meta files - 
    ''' everything that supports your current OLE platform.
    ''' </summary>
    ''' <param name="fileName">File to load the picture from.</param>
    ''' <returns>The picture or null on failure.</returns>
    Protected Shared Function OleLoadPictureFile(ByVal fileName As String) As Object
        Dim retVal As Object = Nothing
        ' The String overload boxes the name for the Object-typed import and discards its integer
        ' result, so retVal staying Nothing is the only sign of failure.
        OleLoadPictureFile(CObj(fileName), retVal)
        Return retVal
    End Function

    ''' <summary>
    ''' http://www.codeproject.com/KB/cpp/customcmdbar.aspx
    ''' </summary>
    Protected Shared Function CreatePictureDisp(ByVal image As System.Drawing.Image) As stdole.StdPicture
        ' Delegates to ImageConverter and casts the IPictureDisp to StdPicture, the type assigned
        ' to the button's Picture.
        Return CType(ImageConverter.GetIPictureDispFromImage(image), stdole.StdPicture)
    End Function
End Class

''' <summary>
''' Derives from AxHost so it can call AxHost's protected shared GetIPictureDispFromPicture.
''' </summary>
Friend Class ImageConverter
    Inherits AxHost

    ' Create the instance to be used for conversion
    Friend Sub New()
        ' AxHost's constructor requires a class id string, but the conversion is shared and needs
        ' no instance.
        MyBase.New("52D64AAC-29C1-CAC8-BB3A-115F0D3D77CB")
    End Sub

    ''' <summary>
    ''' Convert an image to an IPictureDisp instance
    ''' </summary>
    ''' <param name="image">Image to be converted</param>
    ''' <returns>IPictureDisp instance containing the image</returns>
    Public Shared Function GetIPictureDispFromImage(ByVal image As System.Drawing.Image) As stdole.IPictureDisp
        Return CType(GetIPictureDispFromPicture(image), stdole.IPictureDisp)
    End Function
End Class
