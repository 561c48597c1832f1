''' <summary>
''' Holds the licenses read from a decoded license table. Row 0 supplies the company and the
''' machine, and each later row becomes one clsLicense in an array that grows as entries are added.
''' The constructor fills the set through Add, and callers may also call Add afterwards. GetLicense
''' and the default indexer find a module through the same linear search.
''' </summary>
Public Class clsLicenses
    Private _licenses() As clsLicense
    Private _machine As String

    Private _company As String
    Private _WDLizenz As String

    Sub New(licenseStringArray(,) As String)

        Try
            If licenseStringArray Is Nothing = False Then


                ' Column 1 of row 0 holds "company#machine": "Firm#Host1" gives company Firm and
                ' machine Host1, while "Firm" alone gives machine "all".
                Dim machinestring() As String = licenseStringArray(0, 1).Split("#")

                If machinestring.Length > 1 Then
                    _machine = machinestring(1)
                Else
                    _machine = "all"
                End If

                _company = machinestring(0)

                ' Just take the first line - that should be the company - by now
                For i = 1 To licenseStringArray.GetLength(0) - 2

                    ' The loop stops at GetLength(0) - 2 because the splitter allocates one more
                    ' row than it fills; with three entries the table has four rows, and rows 1
                    ' and 2 are read.
                    Dim strAnzprofile As String = licenseStringArray(i, 3)

                    If strAnzprofile.ToLower = "unlimited" Then
                        ' "unlimited" in any letter case becomes 99 profiles.
                        strAnzprofile = 99
                    End If

                    ' Column 1 is converted to Date in this call; an unparsable date throws, the
                    ' catch below logs it, and the remaining rows are not added.
                    Add(licenseStringArray(i, 0), licenseStringArray(i, 1), licenseStringArray(i, 2), strAnzprofile)
                Next

            End If


        Catch ex As Exception
            clsLogger.Add("Unexpected Error in New License: " & vbCrLf & ex.Message)
        End Try
    End Sub

    Public Sub Add(modulename As String, expires As Date, type As String, anzprof As String)
        If _licenses Is Nothing = False Then
            ' Grows the array by one slot per call, so the new license always lands at the last
            ' index; duplicate module names are kept.
            ReDim Preserve _licenses(_licenses.Length)
        Else
            ReDim Preserve _licenses(0)
        End If

        _licenses(_licenses.Length - 1) = New clsLicense(modulename, expires, type, anzprof)

    End Sub

    Public Function GetLicense(modulename As String) As clsLicense
        If _licenses Is Nothing = False Then
            For Each license As clsLicense In _licenses
                ' Returns the first entry whose name matches, so with duplicates the later ones
                ' are never returned; returns Nothing when the name is absent or no license was
                ' ever added.
                If license.Modulename = modulename Then
                    Return license
                End If
            Next
        End If

        Return Nothing
    End Function

    Public ReadOnly Property Licenses As clsLicense()
        Get
            Return _licenses
        End Get
    End Property

    Default Public ReadOnly Property License(modulename As String) As clsLicense
        Get
            Return GetLicense(modulename)
        End Get
    End Property

    Public Property Company As String
        Get
            Return _company
        End Get
        Set(value As String)
            _company = value
        End Set
    End Property

    Public Property machine As String
        Get
            Return _machine
        End Get
        Set(value As String)
            _machine = value
        End Set
    End Property

End Class
