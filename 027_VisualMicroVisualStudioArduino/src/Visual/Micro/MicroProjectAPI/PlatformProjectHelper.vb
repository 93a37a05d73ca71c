' Classifies shared C++ item project files by their configured name suffixes and generates
' ".vcxitems" shared projects from a board's platform or variant folder. The classification
' functions all reduce to IsSharedProjectFileNameOfType, each testing a different set of suffixes
' read from the add-in's AppSettings. The two Create functions make the destination folder if
' needed, walk every file under the source folder, and return the path of the ".vcxitems" file. An
' existing project file is returned as is rather than regenerated. The platform version also keeps
' a small "platform.properties" file beside the project in step with the board's platform path.
Imports System.IO

Imports EnvDTE80
Imports EnvDTE
Imports System.Threading.Thread

Namespace Visual.Micro.MicroProjectAPI
    Public Class PlatformProjectHelper

        ''' <summary>
        ''' Extension appended to a suffix or file type name to form a shared items project file
        ''' name, and used as the second form accepted by the suffix test.
        ''' </summary>
        Public Const PROJECT_EXT_SHARED_VC As String = ".vcxitems"

        ''' <summary>
        ''' Every suffix the classification functions compare against comes from these settings, so
        ''' changing a setting changes which names match.
        ''' </summary>
        Public Shared ReadOnly Property AppSettings As AddInToolsOptions
            Get
                Return Helper.AddInApp.AppSettings
            End Get
        End Property

        ''' <summary>
        ''' Passes when the name carries either the dynamically created core suffix or the
        ''' dynamically created variant suffix, the same test as IsDynamicCoreOrVariantProjectType.
        ''' </summary>
        Public Shared Function IsDynamicPlatformProjectType(fileNameAndExt As String) As Boolean
            Return (IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix) OrElse
                    IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix))
        End Function

        Public Shared Function IsDynamicLibraryProjectType(fileNameAndExt As String) As Boolean
            Return IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformLibraryProjectNameSuffix)
        End Function

        Public Shared Function IsDynamicCoreProjectType(fileNameAndExt As String) As Boolean
            Return IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix)
        End Function
        Public Shared Function IsDynamicCoreOrVariantProjectType(fileNameAndExt As String) As Boolean
            Return (IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix) OrElse
                    IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix))
        End Function

        Public Shared Function IsDynamicVariantProjectType(fileNameAndExt As String) As Boolean
            Return IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix)
        End Function


        ''' <summary>
        ''' Broader than the dynamic checks: also accepts the override core, override variant and
        ''' override platform suffixes, five suffixes in all.
        ''' </summary>
        Public Shared Function IsPlatformProjectType(fileNameAndExt As String) As Boolean
            Return (IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix) OrElse
                   IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.OverridePlatformCoreProjectNameSuffix) OrElse
                   IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix) OrElse
                   IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.OverridePlatformVariantProjectNameSuffix) OrElse
                   IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.OverridePlatformProjectNameSuffix))

        End Function



        ''' <summary>
        ''' The name is lowercased before comparing and the suffix is used as given. For example,
        ''' with a suffix "-x", "Abc-X.vcxitems" becomes "abc-x.vcxitems" and matches through the
        ''' second test, while "abc-x" matches through the first.
        ''' </summary>
        Public Shared Function IsSharedProjectFileNameOfType(fileNameAndExt As String, sType As String) As Boolean
            Return (fileNameAndExt.ToLower.EndsWith(sType) Or fileNameAndExt.ToLower.EndsWith(sType & PROJECT_EXT_SHARED_VC))
        End Function

        ''' <summary>
        ''' Returns the path of "&lt;fileTypeExt&gt;.vcxitems" inside newProjPath. The project is
        ''' written only when that file does not exist yet. When it exists, allowOverwrite decides
        ''' only whether "platform.properties" is refreshed before returning.
        ''' </summary>
        Public Shared Function CreateSharedProjectForPlatform(brd As Global.Visual.Micro.TorneZaAPI.Board, newProjPath As String, platformFolder As String, destPlatformFolder As String, allowOverwrite As Boolean, fileTypeExt As String) As String

            Dim dirInfoFrom As DirectoryInfo = New DirectoryInfo(platformFolder)
            Dim dirInfoTo As DirectoryInfo = New DirectoryInfo(newProjPath)
            ' The destination must exist before platform.properties or the project file can be
            ' written into it.
            If (Not System.IO.Directory.Exists(dirInfoTo.FullName)) Then
                System.IO.Directory.CreateDirectory(dirInfoTo.FullName)
            End If
            Dim strCpp = New Dictionary(Of String, String)
            Dim strInc = New Dictionary(Of String, String)
            Dim strText = New Dictionary(Of String, String)
            Dim strNone = New Dictionary(Of String, String)
            Dim cpp_entry As String = "<ClCompile Include=""{0}"" />"
            Dim inc_entry As String = "<ClInclude Include=""{0}"" />"
            Dim text_entry As String = "<Text Include=""{0}"" />"
            Dim none_entry As String = "<None Include=""{0}"" />"
            Dim dirList As New Dictionary(Of String, String)
            ' Recursive walk over the platform folder. Files whose names start with "." are
            ' skipped.
            For Each subFile In dirInfoFrom.GetFiles("*.*", SearchOption.AllDirectories)
                If (Not subFile.Name.StartsWith(".")) Then
                    Dim filterName As String = ""
                    ' Files directly in the platform folder keep an empty filterName. Deeper files
                    ' get their path relative to it; for example, with platformFolder "C:\p", a
                    ' file in "C:\p\cores\avr" gives "cores\avr".
                    If subFile.DirectoryName <> dirInfoFrom.FullName Then
                        filterName = subFile.DirectoryName.Replace(dirInfoFrom.FullName & "\", "")
                    End If

                    If Not String.IsNullOrEmpty(filterName) Then
                        ' Each distinct relative subfolder is recorded once, with a freshly
                        ' generated GUID.
                        If Not dirList.ContainsKey(filterName) Then
                            dirList.Add(filterName, System.Guid.NewGuid.ToString())
                        End If
                    End If

                    ' Extension matching is case-insensitive. Assembly ".s" files are grouped with
                    ' C and C++ sources, and unlisted extensions fall to the None group. Keys are
                    ' full file paths, so Add never meets a duplicate.
                    Select Case subFile.Extension.ToLower
                        Case ".cpp", ".c", ".s"
                            strCpp.Add(String.Format(cpp_entry, subFile.FullName, filterName), filterName)
                        Case ".h", ".hh", ".hpp"
                            strInc.Add(String.Format(inc_entry, subFile.FullName, filterName), filterName)
                        Case ".ino", ".pde", ".json", ".csv", ".txt", ".rd", ".ld", ".properties"
                            strText.Add(String.Format(text_entry, subFile.FullName, filterName), filterName)
                        Case Else
                            strNone.Add(String.Format(none_entry, subFile.FullName, filterName), filterName)
                    End Select
                End If
            Next

            Dim newProjectPath As String = Path.Combine(dirInfoTo.FullName, fileTypeExt & PlatformProjectHelper.PROJECT_EXT_SHARED_VC)
            ' Without allowOverwrite, an existing project is returned at once and
            ' platform.properties is left untouched.
            If File.Exists(newProjectPath) AndAlso Not allowOverwrite Then
                Return newProjectPath
            End If
            ' Any failure while reading or writing platform.properties is swallowed, so it never
            ' stops project creation.
            Try
                Dim strWriter As New StringWriter
                strWriter.WriteLine("project_type=platform")
                strWriter.WriteLine($"platform_path={brd.BoardPlatformBasePath}")
                strWriter.WriteLine("readonly=true")
                Dim platformInfoFilePath As String = Path.Combine(dirInfoTo.FullName, "platform.properties")
                ' Written when missing or when its text differs from the three generated lines, so
                ' an unchanged file is not rewritten.
                If Not File.Exists(platformInfoFilePath) Then
                    File.WriteAllText(platformInfoFilePath, strWriter.ToString)
                ElseIf Not File.ReadAllText(platformInfoFilePath) = strWriter.ToString Then
                    File.WriteAllText(platformInfoFilePath, strWriter.ToString)
                End If
            Catch ex As Exception
            End Try

            ' Minimal shared items project. It gets a new ItemsProjectGuid on every creation and
            ' adds the project file's own directory to each compile's include directories.
            Dim vcxFileTemplate As String = "<?xml version=""1.0"" encoding =""utf-8"" ?>
<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003"" >
  <PropertyGroup Label=""Globals"" >
    <MSBuildAllProjects>$(MSBuildAllProjects);$(MSBuildThisFileFullPath)</MSBuildAllProjects>
    <HasSharedItems>true</HasSharedItems>
    <ItemsProjectGuid>{" & System.Guid.NewGuid.ToString() & "}</ItemsProjectGuid>
  </PropertyGroup>
  <ItemDefinitionGroup>
    <ClCompile>
      <AdditionalIncludeDirectories>%(AdditionalIncludeDirectories);$(MSBuildThisFileDirectory)</AdditionalIncludeDirectories>
    </ClCompile>
  </ItemDefinitionGroup>
  <ItemGroup>
    <ProjectCapability Include=""SourceItemsFromImports"" />
  </ItemGroup>
</Project>"

            Try
                ' Reached with allowOverwrite set as well, so an existing project file is still
                ' kept rather than replaced.
                If File.Exists(newProjectPath) Then
                    Return newProjectPath 'file already exists
                End If
                File.WriteAllText(newProjectPath, vcxFileTemplate)
            Catch ex As Exception
                ' Wraps any write failure in a new exception whose message carries the original
                ' error text.
                Throw New Exception("Unable to create a shared library project." & vbCrLf & "Visual Micro does not have permission to create a .vcxitems file in the specified folder: " & dirInfoFrom.FullName & vbCrLf & ex.Message)
            End Try

            Return newProjectPath
        End Function

        ''' <summary>
        ''' Same recursive walk and extension grouping as the platform version, but entries go into
        ''' plain lists and are written into the project file. The project name is fixed per board
        ''' and there is no overwrite option.
        ''' </summary>
        Public Shared Function CreateSharedProjectForVariant(brd As Global.Visual.Micro.TorneZaAPI.Board, newProjPath As String, variantFolder As String, destPlatformFolder As String) As String

            Dim dirInfoFrom As DirectoryInfo = New DirectoryInfo(variantFolder)
            Dim dirInfoTo As DirectoryInfo = New DirectoryInfo(newProjPath)
            If (Not System.IO.Directory.Exists(dirInfoTo.FullName)) Then
                System.IO.Directory.CreateDirectory(dirInfoTo.FullName)
            End If
            Dim strCpp As New List(Of String)
            Dim strInc As New List(Of String)
            Dim strText As New List(Of String)
            Dim strNone As New List(Of String)
            Dim cpp_entry As String = "<ClCompile Include=""{0}"" />"
            Dim inc_entry As String = "<ClInclude Include=""{0}"" />"
            Dim text_entry As String = "<Text Include=""{0}"" />"
            Dim none_entry As String = "<None Include=""{0}"" />"
            For Each subFile In dirInfoFrom.GetFiles("*.*", SearchOption.AllDirectories)
                If (Not subFile.Name.StartsWith(".")) Then
                    Select Case subFile.Extension.ToLower
                        Case ".cpp", ".c", ".s"
                            ' Paths are XML-escaped because they are inserted as attribute values;
                            ' characters such as "&" or quotes would otherwise break the generated
                            ' XML.
                            strCpp.Add(String.Format(cpp_entry, System.Security.SecurityElement.Escape(subFile.FullName)))
                        Case ".h", ".hh", ".hpp"
                            strInc.Add(String.Format(inc_entry, System.Security.SecurityElement.Escape(subFile.FullName)))
                        Case ".ino", ".pde", ".json", ".csv", ".txt", ".rd", ".ld", ".properties"
                            strText.Add(String.Format(text_entry, System.Security.SecurityElement.Escape(subFile.FullName)))
                        Case Else
                            strNone.Add(String.Format(none_entry, System.Security.SecurityElement.Escape(subFile.FullName)))
                    End Select
                End If
            Next

            ' Named from the board's package and board name, for example package "pkg" and board
            ' "uno" give "pkg.uno.variant.vcxitems".
            Dim newProjectPath As String = Path.Combine(dirInfoTo.FullName, brd.TargetPackage.Name & "." & brd.BoardName & ".variant.vcxitems")
            ' An existing variant project is returned unchanged, so files added to the variant
            ' folder later are not listed until it is deleted.
            If File.Exists(newProjectPath) Then
                Return newProjectPath
            End If

            ' Each group's entries are joined with CRLF, so an empty group yields an empty
            ' ItemGroup element. The source folder is recorded, escaped, in UserProperties
            ' alongside a platform marker.
            Dim vcxFileTemplate As String = "<?xml version=""1.0"" encoding =""utf-8"" ?>
<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003"" >
  <PropertyGroup Label=""Globals"" >
    <MSBuildAllProjects>$(MSBuildAllProjects);$(MSBuildThisFileFullPath)</MSBuildAllProjects>
    <HasSharedItems>true</HasSharedItems>
    <ItemsProjectGuid>{" & System.Guid.NewGuid.ToString() & "}</ItemsProjectGuid>
  </PropertyGroup>
  <ItemDefinitionGroup>
    <ClCompile>
      <AdditionalIncludeDirectories>%(AdditionalIncludeDirectories);$(MSBuildThisFileDirectory)</AdditionalIncludeDirectories>
    </ClCompile>
  </ItemDefinitionGroup>
  <ItemGroup>
    <ProjectCapability Include=""SourceItemsFromImports"" />
  </ItemGroup>
  <ItemGroup>
    " & String.Join(vbCrLf, strCpp.ToArray) & "
  </ItemGroup>
  <ItemGroup>
    " & String.Join(vbCrLf, strInc.ToArray) & "
  </ItemGroup>
  <ItemGroup>
    " & String.Join(vbCrLf, strText.ToArray) & "
  </ItemGroup>
  <ItemGroup>
    " & String.Join(vbCrLf, strNone.ToArray) & "
  </ItemGroup>

  <ProjectExtensions>
    <VisualStudio>
      <UserProperties  vMicroIsPlatform=""Platform"" vMicroOrigPlatformPath=""" & System.Security.SecurityElement.Escape(dirInfoFrom.FullName) & """/>
    </VisualStudio>
    </ProjectExtensions>    
</Project>"

            ' Write failures are rethrown wrapped, with the underlying message appended.
            Try
                File.WriteAllText(newProjectPath, vcxFileTemplate)
            Catch ex As Exception
                Throw New Exception("Unable to create a shared library project." & vbCrLf & "Visual Micro does not have permission to create a .vcxitems file in the specified folder: " & dirInfoFrom.FullName & vbCrLf & ex.Message)
            End Try

            Return newProjectPath
        End Function

    End Class
End Namespace
