' A short example of a program that calls BeldaNo:
'   mono example.exe CONNECTIONSTRING SELECT WD-SERVER WD-USER WD-PASSWORD DOCUMENT INDEX VALUE OBJECTTYPE
' It prints the rows of the SELECT, indexes the document and prints what the server then holds.
Imports System.IO
Imports BeldaNo

Module Example

    Sub Main(args As String())
        clsLogger.LOGFILE_PATH = Path.Combine(Path.GetTempPath(), "beldano-example.log")

        If clsDatabase.Init(args(0)) Then
            Dim table As DataTable = clsDatabase.Return_Datatable(args(1))
            For Each row As DataRow In table.Rows
                Console.WriteLine(String.Join(" | ", row.ItemArray))
            Next
        Else
            Console.WriteLine("No connection to the database.")
        End If

        If clsWindream.CreateSession_AsUser(Environment.UserDomainName, args(2), args(3), args(4)) Then
            Dim indexed As Boolean = clsWD_SET.IndexFile(args(5), args(6), args(7), args(8))
            Dim document As Object = clsWindream.MY_WDSESSION.GetWMObjectByPath(WINDREAMLib.WMEntity.WMEntityDocument, args(5).Substring(2))
            Console.WriteLine("Indexed: {0}; {1} = {2}", indexed, args(6), document.GetVariableValue(args(6)))
        Else
            Console.WriteLine("No windream session.")
        End If

        Console.WriteLine("Log: " & clsLogger.LOGFILE_PATH)
    End Sub

End Module
