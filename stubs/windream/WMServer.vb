' Stand-in for the windream server, which cannot be had here. The server is the folder that the
' environment variable WINDREAM_SERVER_DIR names. Its documents are the plain files in that folder
' (\Invoices\a.pdf is the file Invoices/a.pdf), and its settings are the text file windream.txt
' there, one entry a line:
'   server=NAME            the server's name
'   user=NAME:PASSWORD     a user that may log in
'   objecttype=NAME        an object type
'   attribute=NAME:CODE    an index attribute and its dwAttrType code
' Locks, object types and saved index values are held per document for the life of the process.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices

Friend Class WMServer

    Friend Class DocumentState
        Public Locked As Boolean
        Public ObjectType As String = "Standard"
        Public Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private Shared ReadOnly Documents As New Dictionary(Of String, DocumentState)

    Friend Shared ReadOnly Property Folder As String
        Get
            Dim dir As String = Environment.GetEnvironmentVariable("WINDREAM_SERVER_DIR")
            If String.IsNullOrEmpty(dir) Then Throw New COMException("WINDREAM_SERVER_DIR is not set: no windream server")
            Return dir
        End Get
    End Property

    ''' <summary>The settings file's values for one key, in the order they stand.</summary>
    Friend Shared Function Settings(key As String) As List(Of String)
        Dim found As New List(Of String)
        For Each line As String In File.ReadAllLines(Path.Combine(Folder, "windream.txt"))
            Dim pos As Integer = line.IndexOf("="c)
            If pos > 0 AndAlso String.Equals(line.Substring(0, pos).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                found.Add(line.Substring(pos + 1).Trim())
            End If
        Next
        Return found
    End Function

    Friend Shared ReadOnly Property ServerName As String
        Get
            Dim names As List(Of String) = Settings("server")
            Return If(names.Count > 0, names(0), "")
        End Get
    End Property

    Friend Shared Function CheckUser(server As String, user As String, password As String) As Boolean
        If Not String.Equals(server, ServerName, StringComparison.OrdinalIgnoreCase) Then Return False
        For Each entry As String In Settings("user")
            Dim pos As Integer = entry.IndexOf(":"c)
            If pos > 0 AndAlso String.Equals(entry.Substring(0, pos), user, StringComparison.OrdinalIgnoreCase) _
                AndAlso entry.Substring(pos + 1) = password Then Return True
        Next
        Return False
    End Function

    ''' <summary>The dwAttrType code of an attribute, or Nothing when the settings do not list it.</summary>
    Friend Shared Function AttributeType(name As String) As Object
        For Each entry As String In Settings("attribute")
            Dim pos As Integer = entry.LastIndexOf(":"c)
            If pos > 0 AndAlso String.Equals(entry.Substring(0, pos), name, StringComparison.OrdinalIgnoreCase) Then
                Return Integer.Parse(entry.Substring(pos + 1))
            End If
        Next
        Return Nothing
    End Function

    Friend Shared Function HasObjectType(name As String) As Boolean
        For Each entry As String In Settings("objecttype")
            If String.Equals(entry, name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>The file behind a windream path such as \Invoices\a.pdf.</summary>
    Friend Shared Function FileOf(wmPath As String) As String
        Dim relative As String = wmPath.Replace("\"c, Path.DirectorySeparatorChar).TrimStart(Path.DirectorySeparatorChar)
        Return Path.GetFullPath(Path.Combine(Folder, relative))
    End Function

    Friend Shared Function StateOf(file As String) As DocumentState
        SyncLock Documents
            Dim state As DocumentState = Nothing
            If Not Documents.TryGetValue(file, state) Then
                state = New DocumentState
                Documents(file) = state
            End If
            Return state
        End SyncLock
    End Function

    Friend Shared Sub Forget(file As String)
        SyncLock Documents
            Documents.Remove(file)
        End SyncLock
    End Sub

End Class
