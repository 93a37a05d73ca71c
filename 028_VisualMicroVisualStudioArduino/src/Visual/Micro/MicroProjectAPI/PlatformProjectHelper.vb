Imports System.IO
Imports Visual.Micro.TorneZaAPI


Namespace Visual.Micro.MicroProjectAPI
    Public Class PlatformProjectHelper
        ''' <summary>
        ''' Appended to a suffix when a name is tested, and appended to fileTypeExt to name the
        ''' platform project file.
        ''' </summary>
        Public Const PROJECT_EXT_SHARED_VC As String = ".vcxitems"


        ''' <summary>
        ''' Each access reads through Helper.AddInApp, so the suffix checks see the options
        ''' currently in effect.
        ''' </summary>
        Public Shared ReadOnly Property AppSettings() As AddInToolsOptions
            Get
                Return Helper.AddInApp.AppSettings
            End Get
        End Property

        ''' <summary>
        ''' Determines if the specified projFileAndExt is a name and type for a project that is managed by this class.
        ''' </summary>
        ''' <param name="fileNameAndExt">Only a filename and extension no paths allowed.</param>
        Public Shared Function IsDynamicPlatformProjectType(ByVal fileNameAndExt As String) As Boolean
            ' Gives the same result as IsDynamicCoreOrVariantProjectType, and the override
            ' suffixes are not counted here, unlike IsPlatformProjectType.
            If IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix) OrElse
               IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix) Then Return True
            Return False
        End Function

        Public Shared Function IsDynamicLibraryProjectType(ByVal fileNameAndExt As String) As Boolean
            ' Tests only the library suffix, so core and variant projects return False.
            If IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformLibraryProjectNameSuffix) Then Return True
            Return False
        End Function

        Public Shared Function IsDynamicCoreProjectType(ByVal fileNameAndExt As String) As Boolean
            If IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix) Then Return True
            Return False
        End Function

        Public Shared Function IsDynamicCoreOrVariantProjectType(ByVal fileNameAndExt As String) As Boolean
            If IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix) OrElse
               IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix) Then Return True
            Return False
        End Function

        Public Shared Function IsDynamicVariantProjectType(ByVal fileNameAndExt As String) As Boolean
            If IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Determines if the specified projFileAndExt is a name and type for a project that is managed by this class.
        ''' </summary>
        ''' <param name="fileNameAndExt">Only a filename and extension no paths allowed.</param>
        Public Shared Function IsPlatformProjectType(ByVal fileNameAndExt As String) As Boolean
            ' A name counts as a platform project if it matches any one of five suffixes: dynamic
            ' core, override core, dynamic variant, override variant, or the general override
            ' platform suffix.
            If IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformCoreProjectNameSuffix) OrElse
               IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.OverridePlatformCoreProjectNameSuffix) OrElse
               IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.DynamicallyCreatedPlatformVariantProjectNameSuffix) OrElse
               IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.OverridePlatformVariantProjectNameSuffix) OrElse
               IsSharedProjectFileNameOfType(fileNameAndExt, AppSettings.OverridePlatformProjectNameSuffix) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Determines if the specified projFileAndExt is a name and type for a project that is managed by this class.
        ''' </summary>
        ''' <param name="fileNameAndExt">Only a filename and extension no paths allowed.</param>
        Public Shared Function IsSharedProjectFileNameOfType(ByVal fileNameAndExt As String, ByVal sType As String) As Boolean
            ' Only the file name is lowered before the test. It matches if it ends with the suffix
            ' alone or with the suffix followed by ".vcxitems". For example, suffix ".core" and
            ' the name "Board.Core.vcxitems" become "board.core.vcxitems", which ends with
            ' ".core.vcxitems", so the result is True.
            If fileNameAndExt.ToLower().EndsWith(sType) Or fileNameAndExt.ToLower().EndsWith(sType & PROJECT_EXT_SHARED_VC) Then Return True
            Return False
        End Function

        Public Shared Function CreateSharedProjectForPlatform(brd As Board, ByVal newProjPath As String, ByVal platformFolder As String, ByVal destPlatformFolder As String, ByVal allowOverwrite As Boolean, ByVal fileTypeExt As String) As String
            Dim platformDir As New DirectoryInfo(platformFolder)
            Dim solDir As New DirectoryInfo(newProjPath)
            ' The folder is created up front, so the later writes of platform.properties and the
            ' project file do not fail because it is missing.
            If Not Directory.Exists(solDir.FullName) Then Directory.CreateDirectory(solDir.FullName)

            Dim prjIncludes As New Dictionary(Of String, String)      'list of each C,CPP,S,AS or other compilable file found in the root folder of the platform.
            Dim prjHeaders As New Dictionary(Of String, String)       'list of each Header file file found in the root folder of the platform.
            Dim prjAssets As New Dictionary(Of String, String)        'list of each sketch or text file
            Dim vcxItems As Dictionary(Of String, String) = New Dictionary(Of String, String)()   'list of all other files that are not compiled
            Dim vcFileElementTemplate As String = "<ClCompile Include=""{0}"" />"
            Dim vchFileElementTemplate As String = "<ClInclude Include=""{0}"" />"
            Dim vcTextElementTemplate As String = "<Text Include=""{0}"" />"
            Dim vcOtherElementTemplate As String = "<None Include=""{0}"" />"

            Dim filtersFolderList As Dictionary(Of String, String) = New Dictionary(Of String, String)   'The folder prefix and associated guid for files found in sub folders

            ' Searches every subfolder, and skips any file or dot-file whose name begins with ".".
            For Each file As FileInfo In platformDir.GetFiles("*.*", SearchOption.AllDirectories)
                If file.Name.StartsWith(".") Then Continue For

                Dim vcFolder = ""
                ' Gives the file's folder relative to the platform root. For example, root C:\p
                ' and a file in C:\p\cores\avr give "cores\avr". Files at the root keep an empty
                ' string.
                If file.DirectoryName <> platformDir.FullName Then vcFolder = file.DirectoryName.Replace(platformDir.FullName & "\", "")
                ' Each distinct subfolder gets a new GUID the first time it is seen, and later
                ' files in the same folder reuse that entry.
                If Not String.IsNullOrEmpty(vcFolder) AndAlso filtersFolderList.ContainsKey(vcFolder) = False Then filtersFolderList.Add(vcFolder, Guid.NewGuid().ToString)

                ' The extension is lowered, so ".CPP" and ".cpp" land in the same case. Each
                ' dictionary key is the formatted XML element and its value is the relative
                ' folder.
                Select Case file.Extension.ToLower()
                    Case ".c", ".cpp", ".s"
                        prjIncludes.Add(String.Format(vcFileElementTemplate, file.FullName, vcFolder), vcFolder)

                    Case ".h", ".hh", ".hpp"
                        prjHeaders.Add(String.Format(vchFileElementTemplate, file.FullName, vcFolder), vcFolder)

                    Case ".ino", ".pde"
                        prjAssets.Add(String.Format(vcTextElementTemplate, file.FullName, vcFolder), vcFolder)

                    Case ".json", ".csv", ".rd", ".txt", ".ld", ".properties"
                        prjAssets.Add(String.Format(vcTextElementTemplate, file.FullName, vcFolder), vcFolder)

                    Case Else
                        vcxItems.Add(String.Format(vcOtherElementTemplate, file.FullName, vcFolder), vcFolder)

                End Select
            Next

            ' The file is named from fileTypeExt. For example, "core" gives
            ' "<newProjPath>\core.vcxitems".
            Dim projPath As String = Path.Combine(solDir.FullName, fileTypeExt & PROJECT_EXT_SHARED_VC)

            ' When the project exists and overwriting is off, the method returns before
            ' platform.properties is touched.
            If File.Exists(projPath) AndAlso allowOverwrite = False Then
                Return projPath
            End If

            Try
                'We create a platform project to ensure that third party extension 
                ' registering for the project will process the project correctly.
                Dim txtWriter As StringWriter = New StringWriter()
                ' These three lines form the exact text compared against any existing
                ' platform.properties below.
                txtWriter.WriteLine("project_type=platform")
                txtWriter.WriteLine(String.Format("platform_path={0}", brd.BoardPlatformBasePath))
                txtWriter.WriteLine("readonly={0}", "true")
                Dim platformFilePath = Path.Combine(solDir.FullName, "platform.properties")
                If File.Exists(platformFilePath) Then
                    ' The file is rewritten only when its content differs, so an unchanged file
                    ' keeps its timestamp.
                    If File.ReadAllText(platformFilePath) <> txtWriter.ToString() Then
                        File.WriteAllText(platformFilePath, txtWriter.ToString())
                    End If
                Else
                    File.WriteAllText(platformFilePath, txtWriter.ToString())
                End If
            Catch
                'ignore exceptions. The platform file is not really used, and is not very important.
            End Try

            ' This template lists no file items. A fresh GUID goes into ItemsProjectGuid each time
            ' it is built, and $(MSBuildThisFileDirectory) adds the project's own folder to the
            ' include directories of projects that import it.
            Dim platformVCXItems As String = "<?xml version=""1.0"" encoding =""utf-8"" ?>
<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003"" >
  <PropertyGroup Label=""Globals"" >
    <MSBuildAllProjects>$(MSBuildAllProjects);$(MSBuildThisFileFullPath)</MSBuildAllProjects>
    <HasSharedItems>true</HasSharedItems>
    <ItemsProjectGuid>{" & Guid.NewGuid.ToString & "}</ItemsProjectGuid>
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
                ' Even when allowOverwrite is True, an existing project file is returned unchanged
                ' here. allowOverwrite therefore only decides whether platform.properties gets
                ' refreshed.
                If File.Exists(projPath) Then Return projPath
                File.WriteAllText(projPath, platformVCXItems)
            Catch ex As Exception
                ' Wraps any write failure in a new exception that adds the platform source folder
                ' and the original message.
                Throw New Exception("Unable to create a shared library project." & vbCrLf &
                                    "Visual Micro does not have permission to create a .vcxitems file in the specified folder: " & platformDir.FullName & vbCrLf & ex.Message)
            End Try
            Return projPath


        End Function

        Public Shared Function CreateSharedProjectForVariant(brd As Board, ByVal newProjPath As String, ByVal variantFolder As String, ByVal destPlatformFolder As String) As String
            Dim variantDir As New DirectoryInfo(variantFolder)
            Dim solDir As New DirectoryInfo(newProjPath)
            ' The destination is created first so the final WriteAllText has a folder to write
            ' into.
            If Not Directory.Exists(solDir.FullName) Then Directory.CreateDirectory(solDir.FullName)

            Dim prjIncludes As New List(Of String)      'list of each C,CPP,S,AS file found in the root folder of the platform.
            Dim prjHeaders As New List(Of String)       'list of each Header file file found in the root folder of the platform.
            Dim prjAssets As New List(Of String)        'list of each sketch or text file
            Dim prjOthers As New List(Of String)        'list of all other files that are not compiled
            Dim vcFileElementTemplate As String = "<ClCompile Include=""{0}"" />"
            Dim vchFileElementTemplate As String = "<ClInclude Include=""{0}"" />"
            Dim vcTextElementTemplate As String = "<Text Include=""{0}"" />"
            Dim vcOtherElementTemplate As String = "<None Include=""{0}"" />"

            For Each file As FileInfo In variantDir.GetFiles("*.*", SearchOption.AllDirectories)
                ' Uses the same dot-name skip as the platform method, but this method keeps no
                ' record of subfolders.
                If file.Name.StartsWith(".") Then Continue For
                Select Case file.Extension.ToLower()
                    Case ".c", ".cpp", ".s"
                        ' SecurityElement.Escape replaces XML-special characters such as & and <
                        ' in the path, so each path stays valid inside the Include attribute.
                        prjIncludes.Add(String.Format(vcFileElementTemplate, System.Security.SecurityElement.Escape(file.FullName)))

                    Case ".h", ".hh", ".hpp"
                        prjHeaders.Add(String.Format(vchFileElementTemplate, System.Security.SecurityElement.Escape(file.FullName)))

                    Case ".ino", ".pde"
                        prjAssets.Add(String.Format(vcTextElementTemplate, System.Security.SecurityElement.Escape(file.FullName)))

                    Case ".json", ".csv", ".rd", ".txt", ".ld", ".properties"
                        prjAssets.Add(String.Format(vcTextElementTemplate, System.Security.SecurityElement.Escape(file.FullName)))

                    Case Else
                        prjOthers.Add(String.Format(vcOtherElementTemplate, System.Security.SecurityElement.Escape(file.FullName)))

                End Select
            Next

            ' The name comes from the package and the board, not from the folder. For example,
            ' package "pkg" and board "uno" give "pkg.uno.variant.vcxitems".
            Dim projPath As String = Path.Combine(solDir.FullName, ((brd.TargetPackage.Name & "." & brd.BoardName) & ".variant.vcxitems"))

            ' An existing variant project is returned as is. This method has no overwrite option,
            ' so the file walk above has no effect in this case.
            If File.Exists(projPath) Then Return projPath

            ' Each list is joined with CRLF into its own ItemGroup, and an empty list leaves an
            ' empty ItemGroup. UserProperties stores the escaped variant source folder and marks
            ' the project as Platform.
            Dim variantVCXItems As String = "<?xml version=""1.0"" encoding =""utf-8"" ?>
<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003"" >
  <PropertyGroup Label=""Globals"" >
    <MSBuildAllProjects>$(MSBuildAllProjects);$(MSBuildThisFileFullPath)</MSBuildAllProjects>
    <HasSharedItems>true</HasSharedItems>
    <ItemsProjectGuid>{" & Guid.NewGuid.ToString & "}</ItemsProjectGuid>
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
    " & String.Join(vbCrLf, prjIncludes.ToArray) & "
  </ItemGroup>
  <ItemGroup>
    " & String.Join(vbCrLf, prjHeaders.ToArray) & "
  </ItemGroup>
  <ItemGroup>
    " & String.Join(vbCrLf, prjAssets.ToArray) & "
  </ItemGroup>
  <ItemGroup>
    " & String.Join(vbCrLf, prjOthers.ToArray) & "
  </ItemGroup>

  <ProjectExtensions>
    <VisualStudio>
      <UserProperties  torveZaIsPlatform=""Platform"" torveZaOrigPlatformPath=""" & System.Security.SecurityElement.Escape(variantDir.FullName) & """/>
    </VisualStudio>
    </ProjectExtensions>    
</Project>"
            Try
                ' WriteAllText creates the file. Any failure is rethrown with the variant source
                ' folder in the message.
                File.WriteAllText(projPath, variantVCXItems)
            Catch ex As Exception
                Throw New Exception("Unable to create a shared library project." & vbCrLf &
                                    "Visual Micro does not have permission to create a .vcxitems file in the specified folder: " & variantDir.FullName & vbCrLf & ex.Message)
            End Try
            Return projPath
        End Function
    End Class
End Namespace
