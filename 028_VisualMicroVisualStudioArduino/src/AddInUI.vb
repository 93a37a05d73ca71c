' Reads an encrypted licence file and exposes attributes from its root element. Checks a remote
' server for a newer release by sending a pipe-joined request and reading back either a marker
' string or an XML reply. Keeps a board's debug-menu preference subtree. SysAppSettingsLoader does
' all its work in its constructor, so its flags only mean something after construction.
' AppAutoUpdate reads settings from the AddInApp passed to its constructor and writes any newly
' seen version back into them, so a version already recorded as available is not announced again.
Imports System.Security.Cryptography
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Net.Mail
Imports Visual.Micro.Utils.LicenseShared
Imports Visual.Micro.Xml
Imports Visual.Micro.RSAKey

Imports System.Web
Imports System.Net.Cache
Imports Microsoft.VisualStudio.Imaging
Imports Visual.Micro.Utils
Imports System.ComponentModel
Imports Visual.Micro.Sketch
Imports Visual.Micro.TorneZaAPI
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars

Public Class AddInUI

End Class
''' <summary>
''' Licence state comes from a file in the application directory, decrypted with a key taken from a
''' key container named by the caller.
''' </summary>
Friend Class SysAppSettingsLoader
    Private licenceConfigFileName As String
    Friend CanDebug As Boolean = False
    Friend DebugIsTrial As Boolean = True
    Friend DebugTrialEnd As Date
    ''' <summary>
    ''' Stays Nothing when the file is missing or when decryption or parsing fails, and every
    ''' accessor below then returns an empty string.
    ''' </summary>
    Private _XmlDoc As XmlDocument
    Friend LoaderErrMsg As String = ""
    Friend HasValidLicence As Boolean = False
    ''' <summary>
    ''' Set True only when reading the file throws. A file that decrypts but names another machine
    ''' leaves both this flag and HasValidLicence False.
    ''' </summary>
    Friend InValidLicence As Boolean = False
    Private ReadOnly Property SysXml As String
        Get
            If _XmlDoc IsNot Nothing Then
                Return _XmlDoc.OuterXml
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reads and writes attributes of the document's root element. With no document the getter
    ''' returns "" and the setter does nothing.
    ''' </summary>
    Private Property SysProperty(ByVal propName As String) As String
        Get
            Dim val As String = ""
            If _XmlDoc IsNot Nothing Then
                val = XmlHelper.GetAttribute(_XmlDoc.DocumentElement, propName)
            End If
            Return val
        End Get
        Set(ByVal Value As String)
            If _XmlDoc IsNot Nothing And _XmlDoc IsNot Nothing Then
                XmlHelper.SetAttribute(_XmlDoc.DocumentElement, propName, Value)
            End If
        End Set
    End Property
    Friend ReadOnly Property MachineName As String
        Get
            Return SysProperty("MachineName")
        End Get
    End Property
    Friend ReadOnly Property SerialNumber As String
        Get
            Return SysProperty("SerialNumber")
        End Get
    End Property
    Friend Sub New(ByVal _vmApp As AddInApp, ByVal appProgName As String)
        licenceConfigFileName = My.Application.Info.DirectoryPath & "\" & "Visual.Micro.Visual.Studio.Licx"
        Dim provider = KeyStorage.GetKeyFromContainer(appProgName, True)
        Dim lf As New FileInfo(licenceConfigFileName)
        If lf.Exists Then
            Try
                ' Decryption uses the key pair exported as XML including its private parameters.
                ' Any failure here or in LoadXml lands in the Catch below.
                Dim XmlDoc_txt As String = KeyCryption.DecryptString(provider.ToXmlString(True), File.ReadAllText(licenceConfigFileName))
                _XmlDoc = New XmlDocument
                _XmlDoc.LoadXml(XmlDoc_txt)
                ' The licence is accepted only when its MachineName attribute equals this
                ' computer's name.
                If MachineName = System.Environment.MachineName Then
                    HasValidLicence = True
                    InValidLicence = False
                End If
            Catch ex As Exception
                LoaderErrMsg = "Visual Micro: Please re-register this product"
                InValidLicence = True

            End Try
        End If
    End Sub
End Class

''' <summary>
''' Runs one update query per AutoUpdateCheck call and reports news through the add-in's builder
''' output.
''' </summary>
Friend Class AppAutoUpdate
    Friend HasUpdate As Boolean = True
    Friend Shared ili As Boolean = False
    Private _server_last_contact_timestamp As DateTime
    Private _server_pk As String = ""
    Private _assemblyName As String = ""
    Private _tempLocalPath As String = ""
    Private _vmUpdaterRemotePath As String = ""
    Private _vmApp As AddInApp
    ''' <summary>
    ''' Fills in the default base address on first read and returns the stored value afterwards.
    ''' </summary>
    Private ReadOnly Property vmUpdateRemotePath() As String
        Get
            If _vmUpdaterRemotePath = "" Then
                _vmUpdaterRemotePath = "https://updates.example/appManager"
            End If
            Return _vmUpdaterRemotePath
        End Get
    End Property

    ''' <summary>
    ''' Prefixes the input with a fixed header and '|', encodes it as UTF-16, hashes it with MD5 and
    ''' returns the hash as Base64.
    ''' </summary>
    Private Shared Function MakeAutoUpdaterHashStringPacket(ByVal str As String) As String
        Dim ByteSourceText As [Byte]()
        ByteSourceText = (New UnicodeEncoding).GetBytes("VM_CRYTPO_HEADER" & "|" & str)
        Dim Md5 As New MD5CryptoServiceProvider
        Dim ByteHash As [Byte]() = Md5.ComputeHash(ByteSourceText)
        Return (Convert.ToBase64String(ByteHash))
    End Function

    ''' <summary>
    ''' Appends with a '|' separator, but not before the first value. For example, "1" then "X"
    ''' gives "1|X", and "1" then "" gives "1|", so empty fields still keep their position.
    ''' </summary>
    Private Sub addPacketParam(ByRef str As String, ByVal pvalue As String)
        If str <> "" Then str = str & "|"
        str = str & pvalue
    End Sub

    ''' <summary>
    ''' Returns True only when the server names a version that differs from both the current and the
    ''' last known available version. Any exception is swallowed and gives False. The body is
    ''' compiled only when AUTOSERVER is 0.
    ''' </summary>
    Friend Function AutoUpdateCheck() As Boolean
        Try
            Dim ddcheck As DateTime = DateTime.Now
#If AUTOSERVER = 0 Then
            ' This address is replaced further down, before any request is made, by one that
            ' carries the packet.
            Dim vmUpdateRemotePathStr As String = vmUpdateRemotePath & "/VMReleaseCheck2.aspx?c=1"
            ' Visual Studio major version 17 or later uses the other endpoint.
            If SketchBase.VSVersionAsInt(SketchBase.VS_VER) >= 17 Then
                vmUpdateRemotePathStr = vmUpdateRemotePath & "/VMReleaseCheck22.aspx?c=1"
            End If
            Dim wc As New WebClient
            wc.Headers.Add("User-Agent", "VisualMicroUpdateCheckClient/1.0")
            _server_last_contact_timestamp = DateTime.Now
            Dim reqinfo As String = ""
            ' The fields carry no names, so only their position in the pipe-joined string
            ' identifies them. Reordering these calls changes the meaning of the request.
            addPacketParam(reqinfo, "1")
            'this is VM Visual Studio
            addPacketParam(reqinfo, "VMVSA") 'product name
            addPacketParam(reqinfo, "" & _vmApp.AppSettings.SerialNumber)
            addPacketParam(reqinfo, _vmApp.AppObject.Version())
            addPacketParam(reqinfo, _vmApp.AppSettings.HardwareId)
            addPacketParam(reqinfo, _vmApp.AppSettings.AppVersion)
            addPacketParam(reqinfo, Environment.Version.ToString())
            addPacketParam(reqinfo, ActivationManager.k)
            addPacketParam(reqinfo, "" & _vmApp.AppSettings.DebuggerLicenseKey)
            'is the debugger installed?
            addPacketParam(reqinfo, IIf(_vmApp.DebugToolEnabled, "1", "0"))
            If SketchBase.VSVersionAsInt(SketchBase.VS_VER) >= 17 Then
                ' The whole packet is escaped as a single query value, so its '|' separators are
                ' sent as %7C.
                vmUpdateRemotePathStr = vmUpdateRemotePath & "/VMReleaseCheck22.aspx?c=2" & "&r=" & Uri.EscapeDataString(reqinfo)
            Else
                vmUpdateRemotePathStr = vmUpdateRemotePath & "/VMReleaseCheck2.aspx?c=2" & "&r=" & Uri.EscapeDataString(reqinfo)
            End If

            Dim updaterstr As String = ""
            Try
                ' The Finally disposes the WebClient even when the download throws. The exception
                ' still reaches the outer Catch.
                Using reader As New StreamReader(wc.OpenRead(vmUpdateRemotePathStr))
                    updaterstr = reader.ReadToEnd
                End Using
            Finally
                wc.Dispose()
            End Try
            If String.IsNullOrEmpty(updaterstr) Then
                updaterstr = ""
            End If
            ' A reply starting with "**" sets the shared flag, clears HasUpdate and returns False
            ' without parsing any XML.
            If updaterstr.StartsWith("**") Then
                ili = True
                HasUpdate = False
                Return False
            ElseIf updaterstr <> "" Then
                Dim autoUpdate As New XmlDocument()
                autoUpdate.LoadXml(updaterstr)
                Dim v As String = ""


                v = XmlHelper.GetAttribute(autoUpdate.DocumentElement, "AppVer")

                ' The ReqObs pair is copied into shared SketchBase fields only when ReqObs is
                ' non-empty. Errors here are ignored so they cannot stop the version check.
                Try
                    Dim ot = ""
                    Dim otID = ""
                    ot = XmlHelper.GetAttribute(autoUpdate.DocumentElement, "ReqObs")
                    otID = XmlHelper.GetAttribute(autoUpdate.DocumentElement, "ReqObsID")
                    If Not String.IsNullOrEmpty(ot) Then
                        SketchBase.obsType = ot
                        SketchBase.obsTypeID = otID
                    End If
                Catch ex As Exception
                End Try

                ' Example: with current "1.0" and available "1.1", a reply of "1.1" shows nothing.
                ' A reply of "1.2" shows the message and stores "1.2" as available, so the next
                ' "1.2" reply is silent.
                If v <> "" And v <> _vmApp.AppSettings.AppVersion And v <> _vmApp.AppSettings.AvailableAppVersion Then
                    HasUpdate = True
                    If v <> "" Then
                        _vmApp.AppSettings.AvailableAppVersion = v
                    End If



                    Dim uri As String = ""
                    Dim infouri As String = ""
                    uri = XmlHelper.GetAttribute(autoUpdate.DocumentElement, "ExeUri")
                    infouri = XmlHelper.GetAttribute(autoUpdate.DocumentElement, "WebInfoUri")
                    Dim disctext As String = XmlHelper.GetAttribute(autoUpdate.DocumentElement, "MsgForUser")
                    ' When the server sends no message, the default text names the new version.
                    If disctext = "" Then
                        disctext = "There is a new version (" & v & ") of Visual Micro available for download. Would you like to view the version history now?"
                    End If
                    _vmApp.builderMessage("Visual Micro News")
                    _vmApp.builderMessage(disctext)
                    Return True
                End If

            End If
#End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    Friend Class SysUpdaterInfo

        Friend HasNewVersion As Boolean = False
        Friend NewVersionMoreInfoMessage As String = ""
    End Class

    Public Sub New(ByVal vmApp As AddInApp)
        _vmApp = vmApp
    End Sub

End Class
''' <summary>
''' Holds the "vm.debug.menu" preference subtree of the most recently refreshed board.
''' </summary>
Public Class MicroDebugMenu
    Private MenuPreferences As MCUPreferencesMap
    Public Sub New()

    End Sub


    Public Sub RefreshMenuPrefs(brd As Board)
        ' DirectCast needs the board to be an MCUPreferencesMap at run time, or it throws
        ' InvalidCastException. Each call replaces the previous subtree.
        MenuPreferences = DirectCast(brd, MCUPreferencesMap).createSubTree("vm.debug.menu")
    End Sub

End Class
