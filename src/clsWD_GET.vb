Imports WINDREAMLib

Public Class clsWD_GET
    Public Shared Function WDFile_exists(ByVal WD_File As String)
        Try


            ' Paths that do not start with "\" lose their first two characters, so "W:\dir\a.pdf"
            ' becomes "\dir\a.pdf".
            If WD_File.StartsWith("\") = False Then
                WD_File = WD_File.Substring(2)
            End If

            ' Existence is judged only by whether this lookup throws; the returned object is not
            ' used further.
            Dim oWMObject As WMObject = clsWindream.MY_WDSESSION.GetWMObjectByPath(WMEntity.WMEntityDocument, WD_File)

            If clsLogger.LOG_ERRORS_ONLY = False Then
                clsLogger.Add(" >> WDFile_exists - Could create an object", False)
            End If


            Return True
        Catch ex As Exception
            If clsLogger.LOG_ERRORS_ONLY = False Then
                clsLogger.Add(" >> WDFile_exists- Could not create object for file '" & WD_File & "'", False)
            End If
            Return False
        End Try


    End Function
    Public Shared Function GetTypeOfIndexAsIntByName(indexname As String) As Integer
        Try
            Dim oWMObject As Object = clsWindream.MY_WDSESSION.GetWMObjectByName(WMEntity.WMEntityAttribute, indexname)

            ' Any failure, such as an unknown index name, yields 0.
            Return oWMObject.getVariableValue("dwAttrType")
        Catch ex As Exception

            Return 0

        End Try

    End Function

End Class
