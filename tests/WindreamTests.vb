Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports WINDREAMLib
Imports Xunit

' Runs the windream jobs against stubs/windream, with a server folder of its own for each test.
Public Class WindreamTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own server folder and a
    ''' fresh login.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "wd-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Some tests change the thread culture, so the starting one is kept here for Dispose to
    ''' restore.
    ''' </summary>
    Private ReadOnly _culture As CultureInfo = Thread.CurrentThread.CurrentCulture

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(_folder, "Invoices"))
        ' The stub server is described by windream.txt: its name, a user with name:password, the
        ' object types and the attributes as name:code. The tests below store lists in Tags,
        ' Numbers and Rates.
        File.WriteAllLines(Path.Combine(_folder, "windream.txt"), {
            "server=WDSERVER", "user=admin:secret", "objecttype=Invoice", "objecttype=Contract",
            "attribute=Text:1", "attribute=Count:2", "attribute=Ratio:3", "attribute=Paid:4", "attribute=Due:5",
            "attribute=Net:6", "attribute=Stamp:7", "attribute=Amount:8", "attribute=Start:9", "attribute=Any:10",
            "attribute=Body:8192", "attribute=Tags:4097", "attribute=Numbers:4098", "attribute=Rates:4099"})
        File.WriteAllText(Path.Combine(_folder, "Invoices", "a.pdf"), "content of a")
        ' The stubs are pointed at this folder, and the session is cleared and then logged in
        ' again with the credentials from the user line.
        Environment.SetEnvironmentVariable("WINDREAM_SERVER_DIR", _folder)
        BeldaNo.clsWindream.MY_WDSESSION = Nothing
        Assert.True(BeldaNo.clsWindream.CreateSession_AsUser("DOMAIN", "WDSERVER", "admin", "secret"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = _culture
        ' Deletes recursively, which also removes the version files and documents that the tests
        ' add.
        Directory.Delete(_folder, True)
    End Sub

    Private Shared Function ServerValue(wdPath As String, index As String) As Object
        ' Substring(2) drops the drive, so "W:\Invoices\a.pdf" becomes "\Invoices\a.pdf", the form
        ' this file passes to GetWMObjectByPath.
        Return BeldaNo.clsWindream.MY_WDSESSION.GetWMObjectByPath(WMEntity.WMEntityDocument, wdPath.Substring(2)).GetVariableValue(index)
    End Function

    <Fact>
    Public Sub CreateSessionAsUserChecksThePassword()
        Dim session As Object = BeldaNo.clsWindream.MY_WDSESSION
        Assert.True(session.aLoggedin)

        ' A failed login returns False and leaves the existing session in MY_WDSESSION.
        Assert.False(BeldaNo.clsWindream.CreateSession_AsUser("DOMAIN", "WDSERVER", "admin", "wrong"))
        Assert.Same(session, BeldaNo.clsWindream.MY_WDSESSION)
    End Sub

    <Fact>
    Public Sub CreateSessionLogsInAsTheCurrentUser()
        BeldaNo.clsWindream.MY_WDSESSION = Nothing

        ' Create_Session logs in as the current user without taking credentials.
        Assert.True(BeldaNo.clsWindream.Create_Session())
        Assert.True(BeldaNo.clsWindream.MY_WDSESSION.aLoggedin)
        Assert.True(BeldaNo.clsWD_GET.WDFile_exists("W:\Invoices\a.pdf"))
    End Sub

    <Fact>
    Public Sub WDFileExistsLooksAtTheServer()
        Assert.True(BeldaNo.clsWD_GET.WDFile_exists("W:\Invoices\a.pdf"))
        Assert.False(BeldaNo.clsWD_GET.WDFile_exists("W:\Invoices\missing.pdf"))
    End Sub

    <Fact>
    Public Sub GetTypeOfIndexGivesTheAttributeCode()
        Assert.Equal(4097, BeldaNo.clsWD_GET.GetTypeOfIndexAsIntByName("Tags"))
        ' An unknown attribute name gives 0 rather than an error.
        Assert.Equal(0, BeldaNo.clsWD_GET.GetTypeOfIndexAsIntByName("Unknown"))
    End Sub

    <Fact>
    Public Sub IndexFileConvertsEachType()
        ' en-US makes "." the decimal separator for the cases below.
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US")
        Dim doc As String = "W:\Invoices\a.pdf"
        ' Each case is attribute, input text, and the value expected on the server. For example,
        ' the space in "1 234" is dropped to give 1234, "1 000.25" gives 1000.25, and "19.99"
        ' gives a Decimal. Start stays the string "10:30".
        Dim cases = {
            Tuple.Create("Text", "Hello", CObj("Hello")),
            Tuple.Create("Count", "1 234", CObj(1234)),
            Tuple.Create("Ratio", "2.5", CObj(2.5)),
            Tuple.Create("Net", "1 000.25", CObj(1000.25)),
            Tuple.Create("Paid", "True", CObj(True)),
            Tuple.Create("Due", "2024-03-15", CObj(New Date(2024, 3, 15))),
            Tuple.Create("Stamp", "45000.5", CObj(45000.5)),
            Tuple.Create("Amount", "19.99", CObj(19.99D)),
            Tuple.Create("Start", "10:30", CObj("10:30")),
            Tuple.Create("Any", "x", CObj("x")),
            Tuple.Create("Body", "full text", CObj("full text"))}
        For Each c In cases
            Assert.True(BeldaNo.clsWD_SET.IndexFile(doc, c.Item1, c.Item2, "Invoice"), c.Item1)
            Assert.Equal(c.Item3, ServerValue(doc, c.Item1))
        Next
        ' IndexFile also gives the document the object type that is passed in.
        Assert.Equal("Invoice", BeldaNo.clsWindream.MY_WDSESSION.GetWMObjectByPath(WMEntity.WMEntityDocument, "\Invoices\a.pdf").aObjectType.aName)

        ' List values are appended in order, and the repeated "red" is not added a second time,
        ' which leaves {"red", "blue"}.
        Assert.True(BeldaNo.clsWD_SET.IndexFile(doc, "Tags", "red", "Invoice"))
        Assert.True(BeldaNo.clsWD_SET.IndexFile(doc, "Tags", "blue", "Invoice"))
        Assert.True(BeldaNo.clsWD_SET.IndexFile(doc, "Tags", "red", "Invoice"))
        Assert.Equal(New Object() {"red", "blue"}, ServerValue(doc, "Tags"))
        Assert.True(BeldaNo.clsWD_SET.IndexFile(doc, "Numbers", "1 000", "Invoice"))
        Assert.True(BeldaNo.clsWD_SET.IndexFile(doc, "Numbers", "7", "Invoice"))
        Assert.Equal(New Object() {1000, 7}, ServerValue(doc, "Numbers"))

        ' Text that cannot be converted makes IndexFile return False, and the stored 1234 is left
        ' unchanged.
        Assert.False(BeldaNo.clsWD_SET.IndexFile(doc, "Count", "many", "Invoice"))
        Assert.Equal(1234, ServerValue(doc, "Count"))
    End Sub

    <Fact>
    Public Sub VectorOfDecimalsReadsTheDotInEachCulture()
        ' In de-DE "," is the decimal separator, yet "1 234.5" is expected to give 1234.5.
        ' Switching to en-US then appends 1.5 after the two earlier values.
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("de-DE")
        Assert.True(BeldaNo.clsWD_SET.IndexFile("W:\Invoices\a.pdf", "Rates", "1 234.5", "Invoice"))
        Assert.True(BeldaNo.clsWD_SET.IndexFile("W:\Invoices\a.pdf", "Rates", "0.5", "Invoice"))
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US")
        Assert.True(BeldaNo.clsWD_SET.IndexFile("W:\Invoices\a.pdf", "Rates", "1.5", "Invoice"))
        Assert.Equal(New Object() {1234.5, 0.5, 1.5}, ServerValue("W:\Invoices\a.pdf", "Rates"))
    End Sub

    <Fact>
    Public Sub ReturnVektorArraySkipsAValueGivenAgainAsText()
        Dim document As WMObject = BeldaNo.clsWindream.MY_WDSESSION.GetWMObjectByPath(WMEntity.WMEntityDocument, "\Invoices\a.pdf")
        ' The input {"5", "5"} collapses to a single 5.
        Assert.Equal(New Object() {5}, BeldaNo.clsWindream.Return_VektorArray(document, "Numbers", {"5", "5"}, 4098))

        Assert.True(BeldaNo.clsWD_SET.IndexFile("W:\Invoices\a.pdf", "Numbers", "7", "Invoice"))
        ' After 7 is stored, passing "7" again returns {7}, not {7, 7}.
        Assert.Equal(New Object() {7}, BeldaNo.clsWindream.Return_VektorArray(document, "Numbers", {"7"}, 4098))
    End Sub

    <Fact>
    Public Sub IndexFileRefusesAnotherObjectTypeAndNoSession()
        File.WriteAllText(Path.Combine(_folder, "Invoices", "contract.pdf"), "a contract")
        Dim doc As String = "W:\Invoices\contract.pdf"
        ' This document is typed Contract so that indexing it as Invoice can be refused.
        Assert.True(BeldaNo.clsWD_SET.IndexFile(doc, "Text", "first", "Contract"))

        ' The refused call writes nothing, so Count is still Nothing on the server.
        Assert.False(BeldaNo.clsWD_SET.IndexFile(doc, "Count", "5", "Invoice"))
        Assert.Null(ServerValue(doc, "Count"))
        Assert.False(BeldaNo.clsWD_SET.IndexFile("W:\Invoices\missing.pdf", "Text", "x", "Invoice"))

        ' Without a session, IndexFile returns False instead of throwing.
        BeldaNo.clsWindream.MY_WDSESSION = Nothing
        Assert.False(BeldaNo.clsWD_SET.IndexFile("W:\Invoices\a.pdf", "Text", "x", "Invoice"))
    End Sub

    <Fact>
    Public Sub CreateVersionKeepsTheContent()
        ' A version is expected to copy the content to a.pdf.v1 and the comment to a.pdf.v1.txt
        ' beside it.
        Assert.True(BeldaNo.clsWD_SET.Create_Version("W:\Invoices\a.pdf", "before the change"))
        Assert.Equal("content of a", File.ReadAllText(Path.Combine(_folder, "Invoices", "a.pdf.v1")))
        Assert.Equal("before the change", File.ReadAllText(Path.Combine(_folder, "Invoices", "a.pdf.v1.txt")))

        Assert.False(BeldaNo.clsWD_SET.Create_Version("W:\Invoices\missing.pdf", "none"))
    End Sub

    <Fact>
    Public Sub DeleteWDFileRemovesTheFile()
        Assert.True(BeldaNo.clsWD_SET.Delete_WDFile("W:\Invoices\a.pdf"))
        Assert.False(File.Exists(Path.Combine(_folder, "Invoices", "a.pdf")))

        ' Deleting a file that is already gone returns False.
        Assert.False(BeldaNo.clsWD_SET.Delete_WDFile("W:\Invoices\a.pdf"))
    End Sub
End Class
