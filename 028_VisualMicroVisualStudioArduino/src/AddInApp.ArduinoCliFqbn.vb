' Builds the Arduino CLI fully qualified board name (FQBN) for a board, and finds a project's
' build output folder. An explicit "build.fqbn" board property is used as is. Otherwise the name
' is built from package, platform and board id, plus one chosen option for each custom menu.
Imports System.IO
Imports DWORD = System.Int32
Imports Microsoft.Win32
Imports Visual.Micro.TorneZaAPI
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop
Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports torveZaProjectConvertToLinux
Imports Visual.Micro.TorneZaAPI.debug
Imports Visual.Micro.TorneZaAPI.utils
Imports VSLangProj
Imports Newtonsoft.Json
Imports EnvDTE

Partial Public Class AddInApp
    Inherits SketchAddInAppBase
    Implements Global.Visual.Micro.TorneZaAPI.debug.IdeMessageConsumer
    Implements IWin32Window


    Public Function GetArduinoCLIFQBN(oBoard As Board) As String

        If String.IsNullOrEmpty(oBoard.get("build.fqbn")) Then
            'package:arch:board:option1=choice1,option2=choice2
            Dim res As String = ""
            Try
                If Not oBoard.TargetPlatform.CustomMenus Is Nothing Then
                    Dim cpnu = oBoard.TargetPlatform.CustomMenus.getValues()
                    For Each cpn In cpnu.Keys
                        Dim oMenuTree = oBoard.createSubTree("menu." & cpn).createFirstLevelMap()
                        If oMenuTree.Count > 0 AndAlso Not oBoard.get("vm.menu." & cpn & ".exclude_from_fqbn") = "1" Then
                            'skip excluded menus in fqbn. eg. build.variant and others
                            'add only one chosen option
                            Dim sel = oMenuTree.First
                            ' The setting key is read from the menu's first option only. Every
                            ' option in that menu is then matched against the board's current
                            ' value for that key.
                            Dim setkey = sel.Value.First.Key
                            Dim setval = oBoard.get(setkey)
                            For Each chosen In oMenuTree
                                If chosen.Value.First.Value = setval Then
                                    ' For example, if the current value of that key matches option
                                    ' "cpu=atmega328", ",cpu=atmega328" is appended.
                                    res += "," & cpn & "=" & chosen.Key
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Catch
            End Try

            ' Errors in the menu loop are swallowed, so the name keeps whatever options were
            ' gathered before the failure.
            Try
                res = res.TrimStart(",")
                res = oBoard.get("target_package") & ":" & oBoard.get("target_platform") & ":" & oBoard.get("originalid") & ":" & res
                ' Removes the trailing colon when there are no options, so "arduino:avr:uno:"
                ' becomes "arduino:avr:uno".
                res = res.TrimEnd(":")
                Return res
            Catch
                Return ""
            End Try

        Else
            Return oBoard.get("build.fqbn")
        End If
    End Function

    Private Function GetProjectOutputDirectory(oProject As EnvDTE.Project) As DirectoryInfo

        Dim sOutputFolder As String = ""
        Dim oProjectOutputFolder As DirectoryInfo = Nothing

        Try
            sOutputFolder = GetVSProjectOutputDirectory(oProject, "")
            If String.IsNullOrEmpty(sOutputFolder) Then 'commandbar not ready yet because of debugger
                Return oProjectOutputFolder
            End If

            ' If the path is invalid, the exception is swallowed and Nothing is returned.
            oProjectOutputFolder = New DirectoryInfo(sOutputFolder)

        Catch ex As Exception

        End Try

        Return oProjectOutputFolder
    End Function
End Class
