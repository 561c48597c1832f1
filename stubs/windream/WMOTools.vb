' Stand-in for windream's small COM helpers: the user identity of a login, the server browser and
' the search controller. They work on the folder server in WMServer.vb.
Imports System.Runtime.InteropServices

Namespace WMOTOOLLib
    <ProgId("WMOTool.WMUserIdentity")>
    Public Class WMUserIdentity
        Public Property aDomain As String
        Public Property aServerName As String
        Public Property aUserName As String
        Public Property aPassword As String
    End Class
End Namespace

Namespace WMOBRWSLib
    <ProgId("WMOBrws.ServerBrowser")>
    Public Class ServerBrowser
        Public Function GetCurrentServer() As String
            Return WMServer.ServerName
        End Function
    End Class
End Namespace

Namespace WMOSRCHLib
    Public Class WMOSearchController
    End Class
End Namespace
