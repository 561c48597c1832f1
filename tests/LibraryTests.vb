Imports System.IO
Imports Xunit

' The library keeps its state in Shared fields, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class EncryptionTests
    <Fact>
    Public Sub DecryptsWithItsOwnKeyOnly()
        ' Encrypts a connection string with one key, then checks that it round-trips only under
        ' that same key.
        Dim encrypted As String = New BeldaNo.clsEncryption("first key").EncryptData("Server=db;Password=geheim")

        Assert.NotEqual("Server=db;Password=geheim", encrypted)
        Assert.Equal("Server=db;Password=geheim", New BeldaNo.clsEncryption("first key").DecryptData(encrypted))
        ' other starts as Nothing and the Try drops any exception, so a wrong-key decrypt that
        ' throws passes just as one that returns other text does.
        Dim other As String = Nothing
        Try
            other = New BeldaNo.clsEncryption("second key").DecryptData(encrypted)
        Catch ex As Exception
        End Try
        Assert.NotEqual("Server=db;Password=geheim", other)
    End Sub
End Class

Public Class LicenseTests
    Private Const Password As String = "test-only password"
    ''' <summary>
    ''' The text is "Customer:" plus the company, an optional "#" and machine, then ";"-separated
    ''' name:expiry:type:count entries; one entry expired in 2020 and one runs to 2099, so both
    ''' IsExpired outcomes are checked.
    ''' </summary>
    Private Const LicenseText As String = "Customer:Muster GmbH#PC-0815;Archive:2020-01-31:Full:5;Scan:2099-12-31:Trial:unlimited"

    <Fact>
    Public Sub ReadsTheKeyThatEncodeLicenseKeyMade()
        Dim key As String = New BeldaNo.clsLicenseManager(Password).EncodeLicenseKey(LicenseText, Password)
        Dim licenses As BeldaNo.clsLicenses = New BeldaNo.clsLicenseManager(Password, key).Licenses

        Assert.Equal("Muster GmbH", licenses.Company)
        Assert.Equal("PC-0815", licenses.machine)
        ' Only the two entries after the Customer segment count as licenses.
        Assert.Equal(2, licenses.Licenses.Length)
        Dim archive As BeldaNo.clsLicense = licenses.GetLicense("Archive")
        Assert.Equal(New Date(2020, 1, 31), archive.Expires)
        Assert.Equal("Full", archive.Type)
        Assert.Equal("5", archive.Anz_Profile)
        Assert.True(archive.IsExpired)
        ' The default indexer looks a license up by name, like GetLicense.
        Dim scan As BeldaNo.clsLicense = licenses("Scan")
        Assert.Equal("Trial", scan.Type)
        ' A count of "unlimited" is expected to read back as "99".
        Assert.Equal("99", scan.Anz_Profile)
        Assert.False(scan.IsExpired)
        Assert.Null(licenses.GetLicense("Unknown"))
    End Sub

    <Fact>
    Public Sub MachineIsAllWithoutHash()
        ' Without "#" in the Customer segment, machine is expected to be "all".
        Dim key As String = New BeldaNo.clsLicenseManager(Password).EncodeLicenseKey("Customer:Muster GmbH;Archive:2099-12-31:Full:1", Password)
        Dim licenses As BeldaNo.clsLicenses = New BeldaNo.clsLicenseManager(Password, key).Licenses

        Assert.Equal("Muster GmbH", licenses.Company)
        Assert.Equal("all", licenses.machine)
    End Sub

    <Fact>
    Public Sub WrongPasswordGivesNoLicenses()
        Dim key As String = New BeldaNo.clsLicenseManager(Password).EncodeLicenseKey(LicenseText, Password)
        Dim manager As New BeldaNo.clsLicenseManager("another password", key)

        ' With the wrong password, licenseString is Nothing and the Licenses object still exists.
        ' Its array is Nothing, and a lookup returns Nothing rather than throwing.
        Assert.Null(manager.licenseString)
        Assert.Null(manager.Licenses.Licenses)
        Assert.Null(manager.Licenses.GetLicense("Archive"))
    End Sub
End Class

Public Class LoggerTests
    <Fact>
    Public Sub AddAppendsToTheLogFile()
        Dim file As String = Path.GetTempFileName()
        Try
            ' LOGG_MSG and LOGFILE_PATH are Shared, so each test sets them first.
            BeldaNo.clsLogger.LOGG_MSG = ""
            BeldaNo.clsLogger.LOGFILE_PATH = file
            Assert.True(BeldaNo.clsLogger.Add("first line", False))
            ' True marks the line: it gets an "#ATTENTION# (" prefix, and the text in the
            ' parentheses is not checked.
            Assert.True(BeldaNo.clsLogger.Add("second line", True))

            Dim lines As String() = IO.File.ReadAllLines(file)
            Assert.Equal("first line", lines(0))
            Assert.StartsWith("#ATTENTION# (", lines(1))
            Assert.EndsWith("): second line", lines(1))
            Assert.Equal("", BeldaNo.clsLogger.LOGG_MSG)
        Finally
            ' Clearing the path in Finally keeps later tests from writing to the deleted temp
            ' file.
            BeldaNo.clsLogger.LOGFILE_PATH = Nothing
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AddWithoutPathKeepsTheMessage()
        BeldaNo.clsLogger.LOGFILE_PATH = Nothing
        BeldaNo.clsLogger.LOGG_MSG = ""

        ' With no path, Add returns False and the message stays in LOGG_MSG.
        Assert.False(BeldaNo.clsLogger.Add("kept in memory", False))
        Assert.Equal("kept in memory", BeldaNo.clsLogger.LOGG_MSG)
    End Sub
End Class
