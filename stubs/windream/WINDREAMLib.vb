' Stand-in for windream's COM client library WINDREAMLib: connections, sessions and the server's
' objects (documents, index attributes, object types), working on the folder server in WMServer.vb.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices

Namespace WINDREAMLib

    ''' <summary>
    ''' WMConnect.Login asks WMServer whether the identity's server, user and password are listed,
    ''' and returns a WMSession either way, with aLoggedin telling the outcome. Until a session is
    ''' logged in, its lookups throw COMException. A WMObject keeps the index values and object type
    ''' set on it only until Save copies them into the document's state, which WMServer shares
    ''' across all objects for the same file. Locks, reads and version copies go to that shared
    ''' state or to the file itself.
    ''' </summary>
    Public Enum WMEntity
        WMEntityDocument = 1
        WMEntityAttribute = 2
        WMEntityObjectType = 3
    End Enum

    Public Class WMObjects
    End Class

    <ProgId("Windream.WMConnect")>
    Public Class WMConnect
        Public Property ModuleId As Integer

        Public Function Login(identity As WMOTOOLLib.WMUserIdentity) As WMSession
            Dim session As New WMSession
            session.aLoggedin = WMServer.CheckUser(identity.aServerName, identity.aUserName, identity.aPassword)
            Return session
        End Function

        ''' <summary>Logs the session in as the current user; the sign-in itself is not rebuilt.</summary>
        Public Sub LoginSession(session As WMSession)
            session.aLoggedin = True
        End Sub
    End Class

    <ProgId("Windream.WMSession")>
    Public Class WMSession
        Private _loggedin As Boolean

        Public Property aLoggedin As Boolean
            Get
                Return _loggedin
            End Get
            Friend Set(value As Boolean)
                _loggedin = value
            End Set
        End Property

        Public Function GetWMObjectByPath(entity As WMEntity, wmPath As String) As WMObject
            CheckLoggedin()
            Dim file As String = WMServer.FileOf(wmPath)
            If entity <> WMEntity.WMEntityDocument OrElse Not System.IO.File.Exists(file) Then
                Throw New COMException("No document at '" & wmPath & "'")
            End If
            Return New WMObject(WMEntity.WMEntityDocument, Path.GetFileName(file), file, Nothing)
        End Function

        Public Function GetWMObjectByName(entity As WMEntity, name As String) As WMObject
            CheckLoggedin()
            If entity = WMEntity.WMEntityAttribute Then
                Dim code As Object = WMServer.AttributeType(name)
                If code IsNot Nothing Then Return New WMObject(entity, name, Nothing, code)
            ElseIf entity = WMEntity.WMEntityObjectType AndAlso WMServer.HasObjectType(name) Then
                Return New WMObject(entity, name, Nothing, Nothing)
            End If
            Throw New COMException("The server knows no object named '" & name & "'")
        End Function

        Private Sub CheckLoggedin()
            If Not _loggedin Then Throw New COMException("The session is not logged in")
        End Sub
    End Class

    Public Class WMObject
        Private ReadOnly _entity As WMEntity
        Private ReadOnly _name As String
        Private ReadOnly _file As String
        Private ReadOnly _attrType As Object
        Private _objectType As WMObject
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(entity As WMEntity, name As String, file As String, attrType As Object)
            _entity = entity
            _name = name
            _file = file
            _attrType = attrType
        End Sub

        Private ReadOnly Property State As WMServer.DocumentState
            Get
                If _entity <> WMEntity.WMEntityDocument Then Throw New COMException("'" & _name & "' is not a document")
                Return WMServer.StateOf(_file)
            End Get
        End Property

        Public ReadOnly Property aName As String
            Get
                Return _name
            End Get
        End Property

        Public Property aObjectType As WMObject
            Get
                If _objectType IsNot Nothing Then Return _objectType
                Return New WMObject(WMEntity.WMEntityObjectType, State.ObjectType, Nothing, Nothing)
            End Get
            Set(value As WMObject)
                _objectType = value
            End Set
        End Property

        Public ReadOnly Property aLocked As Boolean
            Get
                Return State.Locked
            End Get
        End Property

        Public Sub lock()
            Dim s As WMServer.DocumentState = State
            SyncLock s
                If s.Locked Then Throw New COMException("'" & _name & "' is locked")
                s.Locked = True
            End SyncLock
        End Sub

        Public Sub unlock()
            State.Locked = False
        End Sub

        ''' <summary>Makes the values and the object type set on this object the server's.</summary>
        Public Sub Save()
            Dim s As WMServer.DocumentState = State
            SyncLock s
                If _objectType IsNot Nothing Then s.ObjectType = _objectType.aName
                For Each pair As KeyValuePair(Of String, Object) In _values
                    s.Values(pair.Key) = pair.Value
                Next
            End SyncLock
            _objectType = Nothing
            _values.Clear()
        End Sub

        Public Sub Delete()
            File.Delete(_file)
            WMServer.Forget(_file)
        End Sub

        ''' <summary>Keeps the file's current content as the next version beside it (a.pdf.v1),
        ''' with the comment in a.pdf.v1.txt.</summary>
        Public Sub CreateVersion2(keepLocked As Boolean, history As String, comment As String)
            Dim number As Integer = 1
            While File.Exists(_file & ".v" & number)
                number += 1
            End While
            File.Copy(_file, _file & ".v" & number)
            File.WriteAllText(_file & ".v" & number & ".txt", comment)
        End Sub

        ''' <summary>The server's value of an index (Nothing when unset); on an attribute,
        ''' "dwAttrType" gives its type code.</summary>
        Public Function GetVariableValue(name As String) As Object
            If _entity = WMEntity.WMEntityAttribute AndAlso name = "dwAttrType" Then Return _attrType
            Dim value As Object = Nothing
            State.Values.TryGetValue(name, value)
            If TypeOf value Is Object() Then Return CType(value, Object()).Clone()
            Return value
        End Function

        ''' <summary>Holds a value on this object until Save. A CurrencyWrapper arrives as its
        ''' Decimal and an array as Object(), as COM hands them over.</summary>
        Public Sub SetVariableValue(name As String, value As Object)
            If TypeOf value Is CurrencyWrapper Then
                value = CType(value, CurrencyWrapper).WrappedObject
            ElseIf TypeOf value Is Array Then
                Dim items As Array = CType(value, Array)
                Dim copy(items.Length - 1) As Object
                items.CopyTo(copy, 0)
                value = copy
            End If
            _values(name) = value
        End Sub
    End Class

End Namespace
