' Builds 16x16 menu button pictures for Visual Studio command bars and adds named commands that
' carry them. AddCommandWithicon registers a command, places its button in a popup, then calls
' SetControlPicture. That runs PrepareImage, which infers a background colour from the corners and
' maps it to the fixed menu colour, then PrepareMask, then converts the image to an OLE picture
' through the AxHost subclass below. Helpers for loading shell icons and picture files sit
' alongside.
Imports EnvDTE80
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.VisualStudio.CommandBars

Public Class AddInIconUtils
   <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
   Private Structure SHFILEINFO
      Dim hIcon As IntPtr ' : icon
      Dim iIcon As Integer ' : icoIndex
      Dim dwAttributes As Integer ' SFGAO_ flags
      <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)> _
      Dim szDisplayName As Char() ' : out: display name (or path)
      <MarshalAs(UnmanagedType.ByValArray, SizeConst:=80)> _
      Dim szTypeName As Char() ' : out: type name
   End Structure

   <DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
   Private Shared Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
   End Function

   <DllImport("user32.dll", SetLastError:=True)> _
   Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
   End Function

   <DllImport("oleaut32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
   Friend Shared Function OleLoadPictureFile(ByVal fileName As Object, <MarshalAs(UnmanagedType.IDispatch)> ByRef iPictureDisp As Object) As Integer
   End Function

   Private Shared VS_MENUCOLOR As Color = Color.FromArgb(236, 233, 216)

   Public Shared Function AddCommandWithicon(ByVal root As Commands2, menuToAddTo As Microsoft.VisualStudio.CommandBars.CommandBarPopup, ByVal name As String, ByVal buttonText As String, ByVal buttonDescription As String, iconFile As Bitmap, addInInstance As EnvDTE.AddIn) As EnvDTE.Command
      Dim command As EnvDTE.Command

      Dim contextUIGUIDs() As Object = Nothing
      ' The command is registered as enabled and supported, with picture-and-text style, so the
      ' bitmap set below shows next to its text.
      command = root.AddNamedCommand2(addInInstance, name, buttonText, buttonDescription, True, 59, contextUIGUIDs, CInt(EnvDTE.vsCommandStatus.vsCommandStatusSupported) + CInt(EnvDTE.vsCommandStatus.vsCommandStatusEnabled), CInt(EnvDTE80.vsCommandStyle.vsCommandStylePictAndText), EnvDTE80.vsCommandControlType.vsCommandControlTypeButton)
      ' Index 1 puts the new button first in the popup's command bar.
      Dim button As Microsoft.VisualStudio.CommandBars.CommandBarButton = CType(command.AddControl(menuToAddTo.CommandBar, 1), CommandBarButton)

      AddInIconUtils.SetControlPicture(button, iconFile)

      Return command
   End Function

   ''' <summary>
   ''' Corners are compared in pairs (top-left to top-right, top-right to bottom-left, bottom-left
   ''' to bottom-right), and the first match wins; with no match, bottom-right is used. Example:
   ''' corners red, blue, blue, green give blue.
   ''' </summary>
   Private Shared Function guessTransparentColor(bitmap As Bitmap) As Color
      Dim COLOR_TL = bitmap.GetPixel(0, 0)
      Dim COLOR_TR = bitmap.GetPixel(bitmap.Width - 1, 0)
      Dim COLOR_BL = bitmap.GetPixel(0, bitmap.Height - 1)
      Dim COLOR_BR = bitmap.GetPixel(bitmap.Width - 1, bitmap.Height - 1)

      If COLOR_TL = COLOR_TR Then
         Return COLOR_TL
      End If

      If COLOR_TR = COLOR_BL Then
         Return COLOR_TR
      End If

      If COLOR_BL = COLOR_BR Then
         Return COLOR_BL
      End If

      Return COLOR_BR
   End Function

   Protected Shared Function PrepareImage(ByVal image As Image, ByVal transparentColor As Color) As Bitmap
      Dim base As Bitmap = New Bitmap(image)
      ' The output is always 16x16 at 24 bits with no alpha, so larger sources are cropped and
      ' smaller ones padded with the guessed background colour.
      Dim preImage As Bitmap = New Bitmap(16, 16, Imaging.PixelFormat.Format24bppRgb)
      Dim guessedColor As Color = guessTransparentColor(base)

      For i = 0 To preImage.Width - 1
         For j = 0 To preImage.Height - 1
            Dim c As Color = guessedColor
            If i < base.Width AndAlso j < base.Height Then
               c = base.GetPixel(i, j)
            End If

            ' The background test runs before alpha is forced to 255, so a pixel matches only if
            ' its original ARGB equals the guessed colour.
            Dim isGuessed As Boolean = (c = guessedColor)

            'make it opaque
            c = Color.FromArgb(255, c)

            ' Foreground pixels are copied unchanged. A foreground pixel that equals the menu
            ' colour is nudged one step in red so it is not taken for background, e.g.
            ' (236,233,216) becomes (235,233,216). Background pixels become the menu colour.
            If Not isGuessed AndAlso c <> transparentColor Then
               preImage.SetPixel(i, j, c)
            ElseIf Not isGuessed Then
               If c.R > 0 Then
                  preImage.SetPixel(i, j, Color.FromArgb(c.R - 1, c.G, c.B))
               Else
                  preImage.SetPixel(i, j, Color.FromArgb(c.R + 1, c.G, c.B))
               End If
            Else
               preImage.SetPixel(i, j, transparentColor)
            End If
         Next
      Next

      base.Dispose()
      Return preImage
   End Function

   Protected Shared Function PrepareMask(ByVal image As Image) As Bitmap
      Dim base As Bitmap = New Bitmap(image)
      Dim mask As Bitmap = New Bitmap(16, 16, Imaging.PixelFormat.Format24bppRgb)
      Dim guessedColor As Color = guessTransparentColor(base)

      ' Loops over the passed image's size, which matches the 16x16 mask when it gets
      ' PrepareImage's output; white marks background or non-opaque pixels, black the rest.
      For i = 0 To image.Width - 1
         For j = 0 To image.Height - 1
            Dim baseColor = base.GetPixel(i, j)
            Dim maskColor = If(baseColor = guessedColor OrElse baseColor.A < 255, Color.White, Color.Black)
            mask.SetPixel(i, j, maskColor)
         Next
      Next

      base.Dispose()
      Return mask
   End Function

   Protected Shared Function GetIconFromFile(ByVal path As String) As Icon
      Dim fi As New SHFILEINFO
      fi = New SHFILEINFO()
      ' The icon is cloned before its handle is destroyed, so the returned Icon does not depend on
      ' the shell's handle.
      Dim retVal As IntPtr = SHGetFileInfo(path, &H80, fi, Marshal.SizeOf(fi), &H111)
      Dim ico As Icon = CType(Icon.FromHandle(fi.hIcon).Clone(), Icon)
      DestroyIcon(fi.hIcon)
      Return ico
   End Function

   Public Shared Sub SetControlPicture(ByVal button As CommandBarButton, ByVal picture As Bitmap)
      Dim img = PrepareImage(picture, VS_MENUCOLOR)
      Dim mask = PrepareMask(img)
      ' Only the prepared image is applied to the button; the mask is built and disposed without
      ' being used.
      CType(button, _CommandBarButton).Picture = CreatePictureDisp(img)
      mask.Dispose()
   End Sub

   Protected Shared Function GetImageFromAnyFormat(ByVal path As String) As Image
      Dim lCase As String = path.ToLower()
      ' .exe and .ico paths are matched case-insensitively and go through the shell icon lookup;
      ' other files are loaded with embedded colour management.
      If lCase.EndsWith(".exe") OrElse lCase.EndsWith(".ico") Then
         Return GetIconFromFile(path).ToBitmap()
      Else
         Return Image.FromFile(path, True)
      End If
   End Function

   Protected Shared Function OleLoadPictureFile(ByVal fileName As String) As Object
      Dim o As Object = Nothing
      ' The native result code is discarded; the caller gets whatever object the call wrote into
      ' o.
      OleLoadPictureFile(CObj(fileName), o)
      Return o
   End Function

   Protected Shared Function CreatePictureDisp(ByVal image As Image) As stdole.StdPicture
      Return CType(ImageConverter.GetIPictureDispFromImage(image), stdole.StdPicture)
   End Function

End Class

''' <summary>
''' Subclassing AxHost gives access to its protected shared GetIPictureDispFromPicture; the
''' constructor only passes a class id to satisfy AxHost, and the shared helper never creates an
''' instance.
''' </summary>
Friend Class ImageConverter
   Inherits System.Windows.Forms.AxHost

   Friend Sub New()
      MyBase.New("52D64AAC-29C1-CAC8-BB3A-115F0D3D77CB")
   End Sub 'New
   Public Shared Function GetIPictureDispFromImage(image As Image) As stdole.IPictureDisp
      Return CType(AxHost.GetIPictureDispFromPicture(image), stdole.IPictureDisp)
   End Function 'GetIPictureDispFromImage
End Class
