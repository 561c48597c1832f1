''' <summary>
''' Holds one license record: a module name, an expiry date and two string values, all set through
''' the constructor and each readable and writable through a property. IsExpired is computed on
''' every read by comparing today's date with the stored expiry, so its value changes as days pass
''' without any field changing.
''' </summary>
Public Class clsLicense

    Private _modulename As String
    Private _expires As Date
    Private _Typ As String
    Private _anzProf As String

    Public Sub New(modulename As String, expires As Date, _type As String, _anzprofile As String)
        _modulename = modulename
        _expires = expires
        _Typ = _type
        _anzProf = _anzprofile
    End Sub

    Public Property Modulename As String
        Get
            Return _modulename
        End Get
        Set(ByVal Value As String)
            _modulename = Value
        End Set
    End Property

    Public Property Expires As Date
        Get
            Return _expires
        End Get
        Set(ByVal Value As Date)
            _expires = Value
        End Set
    End Property

    ''' <summary>
    ''' The comparison is strict, so a license whose expiry is today still counts as valid; the
    ''' result is a Boolean returned as Object.
    ''' </summary>
    Public ReadOnly Property IsExpired
        Get
            If Date.Today > _expires Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property Type As String
        Get
            Return _Typ
        End Get
        Set(ByVal Value As String)
            _Typ = Value
        End Set
    End Property

    Public Property Anz_Profile As String
        Get
            Return _anzProf
        End Get
        Set(ByVal Value As String)
            _anzProf = Value
        End Set
    End Property

End Class
