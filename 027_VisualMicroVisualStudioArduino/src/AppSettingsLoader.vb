' Reads a licence file stored beside the application and checks whether it belongs to this
' machine, then asks an update server whether a newer version exists. SysAppSettingsLoader uses an
' RSA key from a key container to decrypt the file and loads the result as XML, and its properties
' read attributes of that XML's root element. AppAutoUpdate joins several settings values into one
' pipe-separated packet and sends it in the query string of a GET request. It parses the XML reply
' and, when there is a new version, writes to AppSettings.AvailableAppVersion and the shared
' SketchBase fields and posts messages through builderMessage.
Option Explicit On
Option Strict Off

Imports System.IO
Imports System.Web
Imports System.Xml
Imports Visual.Micro.RSAKey
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils.LicenseShared.ActivationManager
Imports Visual.Micro.Xml.XmlHelper
Imports Visual.Micro.McuUtils.Utils
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography
Imports System.Text

Friend Class SysAppSettingsLoader

    Private licenceConfigFileName As String

    Friend CanDebug As Boolean = False
    Friend DebugIsTrial As Boolean = True
    Friend DebugTrialEnd As DateTime
    ''' <summary>
    ''' Stays Nothing when the file is missing or decryption or parsing fails, so every property
    ''' built on it returns "" in that case.
    ''' </summary>
    Private _XmlDoc As XmlDocument

    Friend LoaderErrMsg As String = ""


    ''' <summary>
    ''' A missing file leaves both flags False, and a decrypted licence for another machine does
    ''' too; InValidLicence is set only by the exception path.
    ''' </summary>
    Friend HasValidLicence As Boolean = False
    Friend InValidLicence As Boolean = False

    Private ReadOnly Property SysXml() As String
        Get
            If _XmlDoc IsNot Nothing Then
                Return _XmlDoc.OuterXml
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Writes to a document that is not loaded are silently dropped.
    ''' </summary>
    Private Property SysProperty(ByVal propName As String) As String
        Get
            If _XmlDoc IsNot Nothing Then
                Return GetAttribute(_XmlDoc.DocumentElement, propName)
            Else
                Return ""
            End If
        End Get

        Set(ByVal Value As String)
            Dim x = _XmlDoc
            If _XmlDoc IsNot Nothing Then
                SetAttribute(_XmlDoc.DocumentElement, propName, Value)
            End If
        End Set
    End Property


    Friend ReadOnly Property MachineName() As String
        Get
            Return SysProperty("MachineName")
        End Get
    End Property

    Friend ReadOnly Property SerialNumber() As String
        Get
            Return SysProperty("SerialNumber")
        End Get
    End Property

    Friend Sub New(ByVal _vmApp As AddInApp, ByVal appProgName As String)

        licenceConfigFileName = My.Application.Info.DirectoryPath + "\Visual.Micro.Visual.Studio.Licx"
        Dim r As RSACryptoServiceProvider = KeyStorage.GetKeyFromContainer(appProgName, True)
        ' load the current xml
        Dim fileInfo As New FileInfo(licenceConfigFileName)

        If fileInfo.Exists Then
            Try

                ' ToXmlString(True) exports the private parameters, which decryption needs;
                ' reading, decrypting and parsing all sit in the Try, so any failure becomes the
                ' re-register message.
                Dim sxml = KeyCryption.DecryptString(r.ToXmlString(True), System.IO.File.ReadAllText(licenceConfigFileName))
                _XmlDoc = New XmlDocument
                _XmlDoc.LoadXml(sxml)
                ' The licence counts only when its stored MachineName equals the running machine's
                ' name.
                If MachineName() = Environment.MachineName Then
                    HasValidLicence = True
                    InValidLicence = False
                End If
            Catch e As System.Exception

                LoaderErrMsg = "Contoso Tools: Please re-register this product"
                InValidLicence = True
            End Try
        End If
    End Sub

End Class


Friend Class AppAutoUpdate

    ''' <summary>
    ''' Starts True and is cleared only when the server reply begins with "**".
    ''' </summary>
    Friend HasUpdate As Boolean = True

    Private _server_last_contact_timestamp As DateTime
    Private _server_pk As String = ""
    Private _assemblyName As String = ""
    Private _tempLocalPath As String = ""
    Private _vmUpdaterRemotePath As String = ""
    ''' <summary>
    ''' Falls back to the built-in server base path and caches it on first read.
    ''' </summary>
    Private ReadOnly Property vmUpdateRemotePath() As String
        Get
            If _vmUpdaterRemotePath = "" Then
                _vmUpdaterRemotePath = "https://www.updates.example/appManager"
            End If
            Return _vmUpdaterRemotePath
        End Get
    End Property

    Private _vmApp As AddInApp

    Public Sub New(ByVal vmApp As AddInApp)
        _vmApp = vmApp
    End Sub

    ''' <summary>
    ''' Hashes the UTF-16 bytes of the header, a pipe and the input with MD5; the 16-byte hash
    ''' always Base64-encodes to 24 characters.
    ''' </summary>
    Private Shared Function MakeAutoUpdaterHashStringPacket(ByVal str As String) As String
        Dim ByteSourceText As Byte() = New System.Text.UnicodeEncoding().GetBytes("VM_CRYTPO_HEADER" & "|" & str)
        Dim Md5Provider As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim packet As String = Convert.ToBase64String(Md5Provider.ComputeHash(ByteSourceText))
        Return packet
    End Function

    ''' <summary>
    ''' Joins values with "|", so appending "1" and then "VMVSA" to "" gives "1|VMVSA".
    ''' </summary>
    Private Sub addPacketParam(ByRef str As String, ByVal pvalue As String)
        If str <> "" Then
            str += "|"
        End If
        str += pvalue
    End Sub

    Friend Class SysUpdaterInfo
        Friend HasNewVersion As Boolean = False
        Friend NewVersionMoreInfoMessage As String = ""
    End Class
    ''' <summary>
    ''' Shared across instances and set when the server reply starts with "**".
    ''' </summary>
    Friend Shared ili As Boolean = False
    Friend Function AutoUpdateCheck() As Boolean
        Try

            Dim tnow = DateTime.Now

            Dim url_vmCheck As String = vmUpdateRemotePath & "/VMReleaseCheck2.aspx?c=1"
            Dim wClient As New Net.WebClient
            _server_last_contact_timestamp = DateTime.Now
            Dim PostMe As String = ""

            addPacketParam(PostMe, "1") 'version
            addPacketParam(PostMe, "VMVSA") 'appcode
            addPacketParam(PostMe, _vmApp.AppSettings.SerialNumber)
            addPacketParam(PostMe, _vmApp.AppObject.Version)
            addPacketParam(PostMe, _vmApp.AppSettings.HardwareId)
            addPacketParam(PostMe, _vmApp.AppSettings.AppVersion)
            addPacketParam(PostMe, System.Environment.Version.ToString())
            addPacketParam(PostMe, k)
            addPacketParam(PostMe, _vmApp.AppSettings.DebuggerLicenseKey)
            addPacketParam(PostMe, IIf(_vmApp.DebugToolEnabled, "1", "0"))

            ' The packet is escaped as a whole so that its pipes and any spaces survive in the
            ' query string.
            url_vmCheck = vmUpdateRemotePath & "/VMReleaseCheck2.aspx?c=2&r=" & System.Uri.EscapeDataString(PostMe)

            Dim s As String = ""
            ' The client is disposed after this single read.
            Using wClient
                Using sr = New StreamReader(wClient.OpenRead(url_vmCheck))
                    s = sr.ReadToEnd()
                End Using
            End Using
            If String.IsNullOrEmpty(s) Then s = ""


            ' A "**" reply returns before any XML parsing, so it never counts as an update.
            If s.StartsWith("**") Then
                ili = True
                HasUpdate = False
                Return False
            End If

            If s <> "" Then
                Dim verDoc As XmlDocument = New XmlDocument
                verDoc.LoadXml(s)
                Dim newAppVer As String = ""
                newAppVer = GetAttribute(verDoc.DocumentElement, "AppVer")


                ' Has its own Try so that a bad ReqObs attribute cannot stop the version check;
                ' the shared fields change only when ReqObs is present.
                Try
                    Dim obsType As String = ""
                    Dim obsTypeID As String = ""

                    obsType = GetAttribute(verDoc.DocumentElement, "ReqObs")
                    obsTypeID = GetAttribute(verDoc.DocumentElement, "ReqObsID")
                    If Not String.IsNullOrEmpty(obsType) Then
                        SketchBase.obsType = obsType
                        SketchBase.obsTypeID = obsTypeID
                    End If


                Catch ex As System.Exception

                End Try

                ' Fires only once for each version, because the announced version is stored. With
                ' installed "1.0" and stored "1.1", a reply of "1.1" stays silent, but "1.2" posts
                ' the message and stores "1.2".
                If Not newAppVer = "" And Not newAppVer = _vmApp.AppSettings.AppVersion And Not newAppVer = _vmApp.AppSettings.AvailableAppVersion Then
                    HasUpdate = True

                    If Not newAppVer = "" Then
                        _vmApp.AppSettings.AvailableAppVersion = newAppVer
                    End If



                    Dim AppDownloadUri As String = GetAttribute(verDoc.DocumentElement, "ExeUri")
                    Dim WebInfoUri As String = GetAttribute(verDoc.DocumentElement, "WebInfoUri")
                    If WebInfoUri = "" Then
                        WebInfoUri = "http://www.updates.example/page/Download.aspx"
                    End If
                    Dim MsgForUser As String = GetAttribute(verDoc.DocumentElement, "MsgForUser")
                    ' The server's MsgForUser wins, and a built-in text naming the new version is
                    ' used when it is blank.
                    If MsgForUser = "" Then
                        MsgForUser = "There is a new version (" + newAppVer + ") of Contoso Tools available for download. Would you like to view the version history now?"
                    End If

                    _vmApp.builderMessage("Contoso Tools News")
                    _vmApp.builderMessage(MsgForUser)

                    Return True
                End If


            End If
        Catch e As System.Exception
        End Try
        Return False

    End Function


End Class
