Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32

Namespace Visual.Micro.Install.Helper
    ''' <summary>
    ''' Writes per-user registry settings and copies template archives so that .ino and .pde sketch
    ''' files open in a custom editor and are treated as source. Key paths used by the registry
    ''' helpers are relative to HKEY_CURRENT_USER, and most are built from m_VsRegPath plus
    ''' m_imp.GetVersionString. Subclasses can override the add-in path and template steps.
    ''' </summary>
    Public Class VsInstallHelper
        ''' <summary>
        ''' Version-specific helper created in the constructor. It supplies IsInstalled, the
        ''' registry base path and the version string that go into the key paths below.
        ''' </summary>
        Protected m_imp As VsHelperImp
        ''' <summary>
        ''' Copied from m_imp once at construction, so later changes to m_imp's field are not seen
        ''' here.
        ''' </summary>
        Private m_VsRegPath As String
        ''' <summary>
        ''' Each entry of AtmelWT_SubPaths is appended directly with no separator, so this constant
        ''' must keep its trailing backslash.
        ''' </summary>
        Const AtmelWT_RegBase As String = "Software\Atmel\Whole Tomato\Visual Assist X\"
        Dim AtmelWT_SubPaths() As String = {"AtmelStudio62", "AtmelStudio7"}
        ''' <summary>
        ''' m_imp must be created before m_VsRegPath is read from it.
        ''' </summary>
        Public Sub New(eVersion As VsHelperImp.VSVersion)
            m_imp = New VsHelperImp(eVersion)
            m_VsRegPath = m_imp.m_VsRegPath
        End Sub

        ''' <summary>
        ''' Delegates entirely to the version helper.
        ''' </summary>
        Public Function IsInstalled() As Boolean
            Return m_imp.IsInstalled
        End Function

        ''' <summary>
        ''' The base class has no target path and answers ""; subclasses override.
        ''' </summary>
        Public Overridable Function GetAddinTargetPath() As String
            Return ""
        End Function

        ''' <summary>
        ''' The base class removes nothing and reports False.
        ''' </summary>
        Public Overridable Function UninstallProjectTemplates() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Copies the template .zip archives stored beside the executing assembly into the user's
        ''' project template folder. It returns True after both copy loops finish, and shows a
        ''' message box if any file or directory step throws.
        ''' </summary>
        Public Overridable Function InstallProjectTemplates() As Boolean
            ' Registry.GetValue needs the hive name inside the key string, unlike the
            ' CurrentUser-based helpers further down.
            Dim ProjTmpKeyPath As String = "HKEY_CURRENT_USER\" + m_VsRegPath + "\" + m_imp.GetVersionString
            'Default Location = HKCU\Software\Atmel\AtmelStudio\6.0_Config\UserProjectTemplatesLocation = C:\Users\CURRENT_USER\Documents\Atmel Studio\Templates\ProjectTemplates
            Dim defaultTemplatesDir As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\Atmel Studio\Templates\ProjectTemplates"
            ' GetValue returns the default when the value is missing but Nothing when the key
            ' itself is missing. The outer If covers the second case, so projTemplatesDir is never
            ' Nothing.
            Dim projTemplatesDir As String = If(Microsoft.Win32.Registry.GetValue(ProjTmpKeyPath, "UserProjectTemplatesLocation", _
                                                defaultTemplatesDir), defaultTemplatesDir).ToString
            ' CreateDirectory also creates missing parent folders, so a profile without the
            ' Documents subfolders still gets the full path.
            If Not Directory.Exists(projTemplatesDir) Then
                Directory.CreateDirectory(projTemplatesDir)
            End If

            ' Templates are located relative to the running assembly's folder, not the current
            ' directory.
            Dim AddinAssembly As New FileInfo(Assembly.GetExecutingAssembly.Location)
            Dim AddinDir As String = AddinAssembly.DirectoryName
            Dim srcDirPath As String = AddinDir + "\Atmel Studio\Project Templates"
            Dim srcDir As DirectoryInfo
            Dim srcFiles() As FileInfo
            Dim srcFile As FileInfo
            Dim srcFPath As String
            Dim srcSubDirs() As DirectoryInfo
            Dim srcSubDir As DirectoryInfo
            Dim destDir As DirectoryInfo
            Dim destSubdirPath As String
            ' One Try covers both copy loops. A failure on any file stops the remaining copies,
            ' and files already copied stay in place.
            Try
                srcDir = New DirectoryInfo(srcDirPath)

                'copy over .zip files that are in the root (isp and breadboard powered) to My Documents\Atmel Studio\Templates\ProjectTemplates
                srcFiles = srcDir.GetFiles("*.zip")
                ' Root-level archives go straight into projTemplatesDir. Overwrite is True, so
                ' reinstalling replaces older copies.
                For Each srcFile In srcFiles
                    srcFPath = srcFile.FullName
                    File.Copy(srcFPath, projTemplatesDir + "\" + srcFPath.Substring(srcFPath.LastIndexOf("\")), True)
                Next

                'copy over project template zip sub-directories which are the language template dirs to My Documents\Atmel Studio\Templates\ProjectTemplates
                srcSubDirs = srcDir.GetDirectories
                ' Each immediate subfolder is mirrored by name under projTemplatesDir. Only one
                ' level is walked, and only .zip files are copied.
                For Each srcSubDir In srcSubDirs
                    destSubdirPath = projTemplatesDir + Path.DirectorySeparatorChar + srcSubDir.Name
                    destDir = New DirectoryInfo(destSubdirPath)
                    If Not destDir.Exists Then
                        destDir.Create()
                    End If
                    For Each srcFile In srcSubDir.GetFiles("*.zip")
                        srcFPath = srcFile.FullName
                        File.Copy(srcFPath, destDir.FullName + "\" + srcFile.Name, True)
                    Next
                Next
                Return True

            Catch Excep As Exception
                MessageBox.Show("Unable to install new project templates" + _
                    Environment.NewLine + projTemplatesDir + Environment.NewLine + Excep.Message, _
                                "Visual Micro")
            End Try
        End Function

        ''' <summary>
        ''' Starts devenv.exe through the shell with the reset switch for the helper add-in and
        ''' blocks until that process exits. Nothing here catches errors, so a failure to start
        ''' reaches the caller.
        ''' </summary>
        Public Sub RunResetAddIn()
            Dim AtmelResetProcess As New Process
            AtmelResetProcess.StartInfo.FileName = "devenv.exe"
            AtmelResetProcess.StartInfo.Arguments = "/resetaddin Visual.Micro.Visual.Studio.Arduino.Helper"
            AtmelResetProcess.StartInfo.UseShellExecute = True
            AtmelResetProcess.Start()
            AtmelResetProcess.WaitForExit()
        End Sub

        ''' <summary>
        ''' Makes four calls, one per extension per IDE version tree. Each call is skipped when its
        ''' key already exists.
        ''' </summary>
        Public Sub RegisterFileExtensionMappingsAtmel()
            Dim RegRoot As String = "Software\Atmel\AtmelStudio"
            RegisterFileExtensionMapping(RegRoot + "\6.2\FileExtensionMapping", "ino")
            RegisterFileExtensionMapping(RegRoot + "\6.2\FileExtensionMapping", "pde")
            RegisterFileExtensionMapping(RegRoot + "\7.0\FileExtensionMapping", "ino")
            RegisterFileExtensionMapping(RegRoot + "\7.0\FileExtensionMapping", "pde")
        End Sub

        ''' <summary>
        ''' Creates regPath\regName with a default value and LogViewID only when the key is absent.
        ''' An existing mapping is left exactly as it is.
        ''' </summary>
        Private Sub RegisterFileExtensionMapping(regPath As String, regName As String)
            Dim FEMKey As RegistryKey
            Try
                ' Opened read-only, because it is used only to test whether the key exists.
                FEMKey = Registry.CurrentUser.OpenSubKey(regPath + "\" + regName)

                If (FEMKey Is Nothing) Then
                    ' CreateSubKey returns a writable key and creates any missing intermediate
                    ' keys, so the SetValue calls work even when FileExtensionMapping itself was
                    ' absent.
                    FEMKey = Registry.CurrentUser.CreateSubKey(regPath + "\" + regName)
                    FEMKey.SetValue("", "{8B382828-6202-11D1-8870-0000F87579D2}")
                    FEMKey.SetValue("LogViewID", "{bc47fa77-b642-4aba-abbf-8012c3fdd096}")
                End If
                ' Closes whichever key was opened or created. Errors are swallowed, so the caller
                ' gets no sign of failure.
                FEMKey.Close()
            Catch ex As Exception
                'unable to register Visual Micro file type mappings
            End Try

        End Sub

        ''' <summary>
        ''' Writes Custom and Type under the pde and ino Default Editors keys, with Type stored as
        ''' the string "1". SetRegValue writes only into existing keys, so nothing is stored unless
        ''' those subkeys already exist.
        ''' </summary>
        Private Sub RegisterDefaultEditors(regPath As String)
            Try
                Dim guid As String = "{8B382828-6202-11D1-8870-0000F87579D2}"
                Dim [type] As String = "1"
                Dim custom As String = "Custom"

                Dim regLocation As String
                regLocation = regPath + "\Default Editors\pde"
                SetRegValue(regLocation, custom, guid, RegistryValueKind.String)
                SetRegValue(regLocation, "Type", [type], RegistryValueKind.String)

                regLocation = regPath + "\Default Editors\ino"
                SetRegValue(regLocation, custom, guid, RegistryValueKind.String)
                SetRegValue(regLocation, "Type", [type], RegistryValueKind.String)
            Catch ex As Exception
                'unable to register Visual Micro file type mappings
            End Try

        End Sub


        ''' <summary>
        ''' For each version in AtmelWT_SubPaths, adds .pde and .ino to the ExtSourceAvr list. A
        ''' failure in one version shows a message and the loop moves on to the next.
        ''' </summary>
        Public Sub AppendExtensionsToInclude_Atmel()
            For Each vstudioVersion2 As String In AtmelWT_SubPaths
                Try
                    Dim regPath = AtmelWT_RegBase + vstudioVersion2
                    Dim regName = "ExtSourceAvr"
                    Dim regval As String = GetRegValue(regPath, regName)
                    ' A missing or empty value skips that version. Nothing is created for it.
                    If String.IsNullOrEmpty(regval) Then
                        Continue For
                    End If

                    'if code is already editable in Visual Studio then do not make any changes
                    If ((regval + ";").IndexOf(".pde;") > -1 And (regval + ";").IndexOf(".ino;") > -1) Then
                        Continue For
                    End If

                    ' Guarantees a separator before appending. For example ".c;.cpp" becomes
                    ' ".c;.cpp;", then ".c;.cpp;.pde;.ino;".
                    If Not regval.EndsWith(";") Then
                        regval = regval + ";"
                    End If
                    Dim appendMade As Boolean = False
                    Dim stringToAppend = ".pde" + ";"
                    ' The test is case-insensitive, so an existing ".PDE;" counts as present and
                    ' is not added again.
                    If Not regval.ToLower.Contains(stringToAppend.ToLower) Then
                        regval = regval + stringToAppend
                        appendMade = True
                    End If
                    stringToAppend = ".ino" + ";"
                    If Not regval.ToLower.Contains(stringToAppend.ToLower) Then
                        regval = regval + stringToAppend
                        appendMade = True
                    End If
                    ' The value is written at most once per version, and only when something was
                    ' appended.
                    If appendMade Then
                        SetRegValue(regPath, regName, regval, RegistryValueKind.String)
                    End If
                Catch ex As Exception
                    MessageBox.Show("Visual Micro was unable to configure syntax color code for Atmel and Whole Tomatoe", ex.ToString())
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Appends ";.pde" and ";.ino" to the VC "Extensions To Include" value when those exact
        ''' forms are absent, ignoring case. For example ".c;.cpp" becomes ".c;.cpp;.pde;.ino".
        ''' </summary>
        Public Sub AppendExtensionsToInclude()
            Dim regPath = m_VsRegPath + "\" + m_imp.GetVersionString + "\" + "VC"
            Dim regName = "Extensions To Include"
            ' GetRegValue answers "" when the key or value is missing. In that case SetRegValue
            ' also does nothing, because the key does not exist.
            Dim regVal As String = GetRegValue(regPath, regName)
            Dim stringToAppend = ";.pde"
            ' Each append is written immediately, so the value can be written twice in one call.
            If Not regVal.ToLower.Contains(stringToAppend.ToLower) Then
                regVal = regVal + stringToAppend
                SetRegValue(regPath, regName, regVal, RegistryValueKind.String)
            End If
            stringToAppend = ";.ino"
            If Not regVal.ToLower.Contains(stringToAppend.ToLower) Then
                regVal = regVal + stringToAppend
                SetRegValue(regPath, regName, regVal, RegistryValueKind.String)
            End If
        End Sub

        ''' <summary>
        ''' Reverses AppendExtensionsToInclude. Replace removes every occurrence of the exact text,
        ''' e.g. ".c;.pde;.ino" becomes ".c".
        ''' </summary>
        Public Sub RemoveExtensionsToInclude()
            Dim regPath = m_VsRegPath + "\" + m_imp.GetVersionString + "\" + "VC"
            Dim regName = "Extensions To Include"
            Dim regVal As String = GetRegValue(regPath, regName)
            Dim stringToRemove = ";.pde"
            If regVal.ToLower.Contains(stringToRemove.ToLower) Then
                regVal = regVal.Replace(stringToRemove, "")
                SetRegValue(regPath, regName, regVal, RegistryValueKind.String)
            End If
            stringToRemove = ";.ino"
            If regVal.ToLower.Contains(stringToRemove.ToLower) Then
                regVal = regVal.Replace(stringToRemove, "")
                SetRegValue(regPath, regName, regVal, RegistryValueKind.String)
            End If
        End Sub

        ''' <summary>
        ''' Maps .pde to the editor GUID under Default Editors and FileExtensionMapping. Each subkey
        ''' is created first because SetRegValue writes only into keys that already exist.
        ''' </summary>
        Public Sub AddDefaultEditorsPDE()
            Dim regPath As String = m_VsRegPath + "\" + m_imp.GetVersionString
            CreateSubkeyIfNotExists(regPath, "Default Editors\pde")

            ' Add keys to "Default Editors" to set our editor as default
            regPath = m_VsRegPath + "\" + m_imp.GetVersionString + "\" + "Default Editors" + "\" + "pde"
            Dim regName As String = "Custom"
            Dim regval As String = "{8B382828-6202-11D1-8870-0000F87579D2}"
            SetRegValue(regPath, regName, regval, RegistryValueKind.String)
            regName = "Type"
            Dim regvalDword As Integer = 1
            ' Type is written here as a DWord, unlike the string "1" written by
            ' RegisterDefaultEditors.
            SetRegValue(regPath, regName, regvalDword, RegistryValueKind.DWord)

            regPath = m_VsRegPath + "\" + m_imp.GetVersionString
            CreateSubkeyIfNotExists(regPath, "FileExtensionMapping\pde")
            regPath = m_VsRegPath + "\" + m_imp.GetVersionString + "\" + "FileExtensionMapping" + "\" + "pde"
            ' An empty value name sets the key's default value.
            regName = ""
            regval = "{8B382828-6202-11D1-8870-0000F87579D2}"
            SetRegValue(regPath, regName, regval, RegistryValueKind.String)
            regName = "LogViewID"
            regval = "{B2F072B0-ABC1-11D0-9D62-00C04FD9DFD9}"
            SetRegValue(regPath, regName, regval, RegistryValueKind.String)

        End Sub

        ''' <summary>
        ''' Mirrors AddDefaultEditorsPDE for .ino. A change to one usually belongs in both.
        ''' </summary>
        Public Sub AddDefaultEditorsINO()
            Dim regPath As String = m_VsRegPath + "\" + m_imp.GetVersionString
            CreateSubkeyIfNotExists(regPath, "Default Editors\ino")

            ' Add keys to "Default Editors" to set our editor as default
            regPath = m_VsRegPath + "\" + m_imp.GetVersionString + "\" + "Default Editors" + "\" + "ino"
            Dim regName As String = "Custom"
            Dim regval As String = "{8B382828-6202-11D1-8870-0000F87579D2}"
            SetRegValue(regPath, regName, regval, RegistryValueKind.String)
            regName = "Type"
            Dim regvalDword As Integer = 1
            SetRegValue(regPath, regName, regvalDword, RegistryValueKind.DWord)

            regPath = m_VsRegPath + "\" + m_imp.GetVersionString
            CreateSubkeyIfNotExists(regPath, "FileExtensionMapping\ino")
            regPath = m_VsRegPath + "\" + m_imp.GetVersionString + "\" + "FileExtensionMapping" + "\" + "ino"
            regName = ""
            regval = "{8B382828-6202-11D1-8870-0000F87579D2}"
            SetRegValue(regPath, regName, regval, RegistryValueKind.String)
            regName = "LogViewID"
            regval = "{B2F072B0-ABC1-11D0-9D62-00C04FD9DFD9}"
            SetRegValue(regPath, regName, regval, RegistryValueKind.String)
        End Sub


        ''' <summary>
        ''' Has no body, so entries written by AddDefaultEditorsPDE stay in place.
        ''' </summary>
        Public Sub RemoveDefaultEditorsPDE()
        End Sub
        ''' <summary>
        ''' Has no body, so entries written by AddDefaultEditorsINO stay in place.
        ''' </summary>
        Public Sub RemoveDefaultEditorsINO()
        End Sub

        ''' <summary>
        ''' The folder itself is stored as a value name with empty data, so adding the same folder
        ''' twice leaves a single entry.
        ''' </summary>
        Public Sub AddLookInFolders(folderName As String)
            Dim regPath As String = m_VsRegPath + "\" + m_imp.GetVersionString
            CreateSubkeyIfNotExists(regPath, "AutomationOptions\LookInFolders")
            regPath = m_VsRegPath + "\" + m_imp.GetVersionString + "\" + "AutomationOptions" + "\" + "LookInFolders"
            Dim regName As String = folderName
            Dim regval As String = ""
            SetRegValue(regPath, regName, regval, RegistryValueKind.String)
        End Sub


        ''' <summary>
        ''' DeleteValue is called with throwOnMissingValue False, so a missing value is a no-op. A
        ''' missing key is skipped by the Nothing check.
        ''' </summary>
        Public Sub RemoveLookInFolders(folderName As String)
            Try
                Dim regPath As String = m_VsRegPath + "\" + m_imp.GetVersionString + "\" + "AutomationOptions" + "\" + "LookInFolders"
                Using rk As RegistryKey = Registry.CurrentUser
                    Using rkSub As RegistryKey = rk.OpenSubKey(regPath, True)
                        If Not (rkSub Is Nothing) Then
                            rkSub.DeleteValue(folderName, False)
                        End If
                    End Using
                End Using
            Catch ex As Exception
                'continue
            End Try
        End Sub

        ''' <summary>
        ''' Creates the child only when the parent exists and the child does not. The parent itself
        ''' is never created, and errors are swallowed.
        ''' </summary>
        Private Sub CreateSubkeyIfNotExists(parentKeyPath As String, subKeyName As String)
            Try
                Using rk As RegistryKey = Registry.CurrentUser
                    Dim fullsubKeyPath As String = parentKeyPath + "\" + subKeyName
                    Dim keyExists As Boolean = True
                    Using rkSub As RegistryKey = rk.OpenSubKey(fullsubKeyPath)
                        If (rkSub Is Nothing) Then
                            keyExists = False
                        End If
                    End Using
                    If Not keyExists Then
                        Using rkParent As RegistryKey = rk.OpenSubKey(parentKeyPath, True)
                            If Not (rkParent Is Nothing) Then
                                rkParent.CreateSubKey(subKeyName)
                            End If
                        End Using
                    End If
                End Using
            Catch ex As Exception
                'something went wrong
            End Try
        End Sub

        ''' <summary>
        ''' Counterpart of CreateSubkeyIfNotExists that removes the child and all its descendants
        ''' when present.
        ''' </summary>
        Private Sub DeleteSubkeyTreeIfExists(parentKeyPath As String, subKeyName As String)
            Try
                Using rk As RegistryKey = Registry.CurrentUser
                    Dim fullsubKeyPath As String = parentKeyPath + "\" + subKeyName
                    Dim keyExists As Boolean = True
                    Using rkSub As RegistryKey = rk.OpenSubKey(fullsubKeyPath)
                        If (rkSub Is Nothing) Then
                            keyExists = False
                        End If
                    End Using
                    If keyExists Then
                        Using rkParent As RegistryKey = rk.OpenSubKey(parentKeyPath, True)
                            If Not (rkParent Is Nothing) Then
                                rkParent.DeleteSubKeyTree(subKeyName)
                            End If
                        End Using
                    End If
                End Using
            Catch ex As Exception
                'something went wrong
            End Try
        End Sub

        ''' <summary>
        ''' Answers "" when the key or value is missing or an exception occurs. A non-string value
        ''' such as a DWord yields Nothing through TryCast instead.
        ''' </summary>
        Private Function GetRegValue(regPath As String, regName As String) As String
            Dim regVal As String = ""
            Try
                Using rk As RegistryKey = Registry.CurrentUser
                    Using rkSub As RegistryKey = rk.OpenSubKey(regPath, True)
                        If Not (rkSub Is Nothing) Then
                            Dim objRegVal As Object = rkSub.GetValue(regName)
                            If Not (objRegVal Is Nothing) Then
                                regVal = TryCast(objRegVal, String)
                            End If
                        End If
                    End Using
                End Using
            Catch ex As Exception
                'continue
            End Try
            Return regVal
        End Function

        ''' <summary>
        ''' Writes only when the key already exists and silently ignores errors. Callers therefore
        ''' create keys beforehand, as AddDefaultEditorsPDE does.
        ''' </summary>
        Private Sub SetRegValue(regPath As String, regName As String, ByVal newRegValue As Object, valueKind As RegistryValueKind)
            Try
                Using rk As RegistryKey = Registry.CurrentUser
                    Using rkSub As RegistryKey = rk.OpenSubKey(regPath, True)
                        If Not (rkSub Is Nothing) Then
                            rkSub.SetValue(regName, newRegValue, valueKind)
                        End If
                    End Using
                End Using
            Catch ex As Exception
                'continue
            End Try
        End Sub
    End Class
End Namespace
