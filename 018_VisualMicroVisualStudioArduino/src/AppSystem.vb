Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Windows.Forms
Imports Visual.Micro.Xml
Imports Visual.Micro.RSAKey
Imports System.Security.Cryptography

''' <summary>
''' Loads an encrypted licence file from the add-in's own directory into an XML document and sets
''' the licence flags, all in the constructor; after that the class only exposes attributes of the
''' document's root element.
''' </summary>
Friend Class SysAppSettingsLoader
    Private licenceConfigFileName As String
    Friend CanDebug As Boolean = False
    Friend DebugIsTrial As Boolean = True
    Friend DebugTrialEnd As Date
    Private _XmlDoc As XmlDocument
    Friend LoaderErrMsg As String = ""
    ''' <summary>
    ''' HasValidLicence and InValidLicence are not opposites: both stay False when the file is
    ''' missing or names another machine, and InValidLicence becomes True only when decrypting or
    ''' parsing throws.
    ''' </summary>
    Friend HasValidLicence As Boolean = False
    Friend InValidLicence As Boolean = False
    Private ReadOnly Property SysXml() As String
        Get
            If Not _XmlDoc Is Nothing Then
                Return _XmlDoc.OuterXml
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes attributes of the root element; with no document loaded the getter returns
    ''' "" and the setter does nothing.
    ''' </summary>
    Private Property SysProperty(ByVal propName As String) As String
        Get
            If Not _XmlDoc Is Nothing Then
                Return XmlHelper.GetAttribute(_XmlDoc.DocumentElement, propName)
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            If Not _XmlDoc Is Nothing Then XmlHelper.SetAttribute(_XmlDoc.DocumentElement, propName, value)
        End Set
    End Property

    Friend ReadOnly Property MachineName() As Object
        Get
            Return SysProperty("MachineName")
        End Get
    End Property
    Friend ReadOnly Property SerialNumber() As Object
        Get
            Return SysProperty("SerialNumber")
        End Get
    End Property

    ''' <summary>
    ''' The appProgName argument names the key container whose RSA key decrypts the licence file.
    ''' Failures inside GetKeyFromContainer happen outside the Try and reach the caller.
    ''' </summary>
    Sub New(ByVal _vmApp As AddInApp, ByVal appProgName As String)
        licenceConfigFileName = My.Application.Info.DirectoryPath & "\" & "Visual.Micro.Visual.Studio.Licx"
        Dim vmRSAProvider As RSACryptoServiceProvider = KeyStorage.GetKeyFromContainer(appProgName, True)

        Dim temp As FileInfo

        temp = New FileInfo(licenceConfigFileName)
        ' A missing file raises no error and sets no message, so every flag keeps its initial
        ' value.
        If temp.Exists Then
            Try
                ' ToXmlString(True) includes the private key parameters, which decryption needs.
                ' If the provider is Nothing, the exception is caught below like a bad file.
                Dim str As String = KeyCryption.DecryptString(vmRSAProvider.ToXmlString(True), File.ReadAllText(licenceConfigFileName))
                _XmlDoc = New XmlDocument
                _XmlDoc.LoadXml(str)
                ' A file that decrypts and parses but was issued for "PC1", when loaded on "PC2",
                ' leaves both HasValidLicence and InValidLicence False.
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
''' Sends installation details to a remote release-check page over HTTP, reads an XML reply and,
''' when a new version is announced, asks the user whether to open its information page.
''' </summary>
Friend Class AppAutoUpdate
    Friend HasUpdate As Boolean = True
    Private _server_last_contact_timestamp As DateTime
    Private _server_pk As String = ""
    Private _assemblyName As String = ""
    Private _tempLocalPath As String = ""
    Private _vmUpdaterRemotePath As String = ""
    Private _vmApp As AddInApp

    ''' <summary>
    ''' Fills in the default base address on first read and reuses the cached value afterwards.
    ''' </summary>
    Private ReadOnly Property vmUpdateRemotePath() As String
        Get
            If _vmUpdaterRemotePath = "" Then
                _vmUpdaterRemotePath = "http://www.vendor.example/appManager"
            End If
            Return _vmUpdaterRemotePath
        End Get
    End Property

    ''' <summary>
    ''' Prefixes the header text and "|", encodes as UTF-16 (UnicodeEncoding) and hashes with MD5.
    ''' The 16-byte digest always becomes a 24-character Base64 string.
    ''' </summary>
    Private Shared Function MakeAutoUpdaterHashStringPacket(ByVal str As String) As String
        Dim u As UnicodeEncoding = New UnicodeEncoding
        Dim header_password As String = "VM_CRYTPO_HEADER"
        Dim hash_password As String = "<hash-password>"
        Dim ciphertext As Byte() = u.GetBytes(header_password + "|" + str)
        Dim md5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
        Dim hash As Byte() = md5.ComputeHash(ciphertext)
        Return Convert.ToBase64String(hash)
    End Function

    ''' <summary>
    ''' Puts a separator only between values: "" then "1" gives "1", then "VMVSA" gives "1|VMVSA".
    ''' An empty first value leaves the string empty, so the next value gets no leading separator
    ''' and its position shifts.
    ''' </summary>
    Private Sub addPacketParam(ByRef str As String, ByVal pvalue As String)
        If Not str = "" Then
            str += "|"
        End If
        str += pvalue
    End Sub

    ''' <summary>
    ''' Returns True only when the server announces a version that differs from both the installed
    ''' one and the last one announced. An empty reply gives False, and any exception shows a
    ''' message and also gives False.
    ''' </summary>
    Friend Function AutoUpdateCheck() As Boolean

        Try
            Dim exec_time As System.DateTime = System.DateTime.Now

            Dim read_url As String = vmUpdateRemotePath & "/VMReleaseCheck.aspx" & "?c=1"
            Dim retReadstream As StreamReader
            Dim webClient As WebClient = New WebClient
            _server_last_contact_timestamp = System.DateTime.Now
            Dim packet As String = ""
            ' Values are joined in a fixed order and are not escaped, so a value that contains "|"
            ' adds an extra field to the joined string.
            addPacketParam(packet, "1")
            addPacketParam(packet, "VMVSA")
            addPacketParam(packet, _vmApp.AppSettings.SerialNumber)
            addPacketParam(packet, _vmApp.AppObject.Version)
            addPacketParam(packet, System.Environment.MachineName)
            addPacketParam(packet, _vmApp.AppSettings.AppVersion)
            addPacketParam(packet, System.Environment.Version.ToString())
            ' EscapeDataString percent-encodes the separators, so the whole packet travels as the
            ' single query value r.
            read_url = vmUpdateRemotePath & "/VMReleaseCheck.aspx" & "?c=2&r=" & System.Uri.EscapeDataString(packet)
            Dim returnStr As String = ""
            retReadstream = Nothing
            ' The Finally closes the reader and disposes the client even when the request fails.
            ' The exception still reaches the outer Catch.
            Try
                retReadstream = New StreamReader(webClient.OpenRead(read_url))
                'read the current response
                returnStr = retReadstream.ReadToEnd()
            Finally
                If retReadstream IsNot Nothing Then retReadstream.Close()
                webClient.Dispose()
            End Try
            If Not returnStr = "" Then
                Dim xmlRetStr As XmlDocument = New XmlDocument
                xmlRetStr.LoadXml(returnStr)
                Dim availAppVer As String = ""
                availAppVer = XmlHelper.GetAttribute(xmlRetStr.DocumentElement, "AppVer")
                ' Saving the announced version stops repeat prompts. With 1.0 installed and 1.1
                ' offered, the first check prompts and stores 1.1. A later check that is still
                ' offered 1.1 returns False without prompting.
                If Not availAppVer = "" And Not availAppVer = _vmApp.AppSettings.AppVersion And Not availAppVer = _vmApp.AppSettings.AvailableAppVersion Then
                    Dim msgForUSer As String
                    Dim exeUri As String
                    Dim webInfoUri As String
                    HasUpdate = True
                    If Not availAppVer = "" Then
                        _vmApp.AppSettings.AvailableAppVersion = availAppVer
                    End If

                    exeUri = XmlHelper.GetAttribute(xmlRetStr.DocumentElement, "ExeUri")
                    webInfoUri = XmlHelper.GetAttribute(xmlRetStr.DocumentElement, "WebInfoUri")
                    If webInfoUri = "" Then
                        webInfoUri = "http://www.vendor.example"
                    End If

                    msgForUSer = XmlHelper.GetAttribute(xmlRetStr.DocumentElement, "MsgForUser")
                    If msgForUSer = "" Then
                        msgForUSer = "There is a new version (" & availAppVer & ") of Visual Micro available for download. Would you like to view the download page now?"
                    End If
                    msgForUSer = msgForUSer & Environment.NewLine & Environment.NewLine & "The latest information about this product is always available at http://www.vendor.example"

                    msgForUSer = msgForUSer & Environment.NewLine & Environment.NewLine & "You can disable this check for new updates in 'Tools>Options>Visual Micro>System'"

                    Dim res As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show(msgForUSer, "Visual Micro - Auto Update", MessageBoxButtons.YesNo, MessageBoxIcon.None)
                    If res = System.Windows.Forms.DialogResult.Yes Then
                        ' The browser is sent through the server's c=3 page, with the information
                        ' address as a parameter, instead of to that address directly.
                        Dim getRemote As String = vmUpdateRemotePath & "/VMReleaseCheck.aspx" & "?c=3&r=" & System.Uri.EscapeDataString(webInfoUri)
                        System.Diagnostics.Process.Start(getRemote)
                    End If

                    Dim cmdInfo As String = XmlHelper.GetAttribute(xmlRetStr.DocumentElement, "CommandInfo")
                    Select Case cmdInfo
                        Case "DS"
                        Case "CL"
                    End Select

                    ' Returns True once the prompt has been shown, whether the user chose Yes or
                    ' No.
                    Return True
                End If
            End If


        Catch ex As Exception
            ' This catches network failures and malformed XML alike, and also a Nothing _vmApp,
            ' because the packet building dereferences it.
            MsgBox("The auto update process failed." + Environment.NewLine + Environment.NewLine + _
                "Tip: This update check can be disabled via 'Tools>Options>Visual Micro' or please visit http://www.vendor.example for further information")
        End Try
        Return False
    End Function

    Friend Class SysUpdaterInfo
        Friend HasNewVersion As Boolean = False
        Friend NewVersionMoreInfoMessage As String = ""
    End Class

    ''' <summary>
    ''' Stores the application object that AutoUpdateCheck reads settings and the version from.
    ''' </summary>
    Public Sub New(ByVal vmApp As AddInApp)
        _vmApp = vmApp
    End Sub
End Class
