''' <summary>
''' Opens windream sessions through late-bound COM objects and builds converted value arrays for a
''' document's vector index fields. CreateSession_AsUser logs in with an explicit domain, server,
''' user and password, while Create_Session logs into the server that a server browser reports as
''' current. Both keep a logged-in session in the shared MY_WDSESSION and return True or False
''' (CreateSession_AsUser can also return Nothing), so callers should check the result before using
''' that field. Return_VektorArray reads a vector field, converts its stored entries with
''' Convert_VectorType, then appends new values not already present. Skips and failures are reported
''' through clsLogger.
''' </summary>
Public Class clsWindream

    Private Const DEBUG As Integer = 0
    Private Const AUS As Integer = 0
    Private Const WINDREAM As Integer = 1
    Private Const VARIABLEN As Integer = 2
    Private Const WMObjectStreamOpenModeReadWrite As Integer = 2
    Private Const WMObjectVariableValueTypeUndefined As Integer = 0
    Private Const WMObjectVariableValueTypeString As Integer = 1
    Private Const WMObjectVariableValueTypeInteger As Integer = 2
    Private Const WMObjectVariableValueTypeFloat As Integer = 3
    Private Const WMObjectVariableValueTypeBoolean As Integer = 4
    Private Const WMObjectVariableValueTypeDate As Integer = 5
    Private Const WMObjectVariableValueTypeFixedPoint As Integer = 6
    Private Const WMObjectVariableValueTypeTimeStamp As Integer = 7
    Private Const WMObjectVariableValueTypeCurrency As Integer = 8
    Private Const WMObjectVariableValueTypeTime As Integer = 9
    Private Const WMObjectVariableValueTypeVariant As Integer = 10
    ''' <summary>
    ''' The low twelve bits hold the base value type and the high bits hold flags. For example, 4097
    ''' is the vector flag 4096 plus type 1 (String).
    ''' </summary>
    Private Const WMObjectVariableValueTypeMask As Integer = &HFFF
    Private Const WMObjectVariableValueFlagMask As Integer = &HFFFFF000
    Private Const WMObjectVariableValueTypeVector As Integer = 4096
    Private Const WMObjectVariableValueTypeFulltext As Integer = 8192
    Private Const WMObjectVariableValueTypeDefaultValue As Integer = &H4000

    Private Const REL_Document_AccessRight As String = "AccessRight"
    Private Const COL_AccessRight_AccessRightID As String = "dwAccessRightID"
    Private Const COL_AccessRight_AccessRight As String = "dwAccessRight"
    Private Const REL_AccessRight_UserOrGroup As String = "AccessRightUserOrGroup"
    Private Const WMAccessRightUndefined As Integer = 0
    Private Const WMAccessRightRead As Integer = 1
    Private Const WMAccessRightWrite As Integer = 2
    Private Const WMAccessRightAdmin As Integer = 4
    ''' <summary>
    ''' Seven is the bitwise combination of Read (1), Write (2) and Admin (4).
    ''' </summary>
    Private Const WMAccessRightAllRights As Integer = 7

    Public Shared MY_WDCONNECT As Object
    ''' <summary>
    ''' Shared by both session routines and set only when a login reports aLoggedin as true. A
    ''' failed login leaves any earlier session in place.
    ''' </summary>
    Public Shared MY_WDSESSION As Object

    'Global OBJECTS
    Public Shared oBrowser As New WMOBRWSLib.ServerBrowser
    Public Shared oDokumentTypen As WINDREAMLib.WMObjects
    Public Shared MY_WDOBJECTTYPE As String
    Public Shared CURRENT_WMOBJECT As WINDREAMLib.WMObject


    Public Shared WD_SERVER As Object
    Private Shared oController As New WMOSRCHLib.WMOSearchController
    Private Shared dwAccessRight As Object

    ''' <summary>
    ''' The Err.Number checks below run only when no exception was raised. A thrown COM error goes
    ''' to the Catch, which logs it and returns False.
    ''' </summary>
    Public Shared Function CreateSession_AsUser(ByVal Domain, ByVal ServerName, ByVal UserName, ByVal Password) As Object
        Try
            '------ create windream Connect object aConnect -------------------------
            Dim windreamConnect As Object = CreateObject("Windream.WMConnect")
            windreamConnect.ModuleId = 9 'wmConnectModuleDMS

            Dim errorText As String
            If Err.Number <> 0 Then
                errorText = "Error in CreateObject (aConnect) - Err.Number: " & Err.Number & vbCrLf & Err.Description
                clsLogger.Add(errorText, True)
                Return Nothing
            End If
            ' The domain, server, user name and password are copied onto this identity object,
            ' which Login receives.
            Dim LoginParms As Object = CreateObject("WMOTool.WMUserIdentity")
            If Err.Number <> 0 Then
                errorText = "Error in CreateObject('WMOTool.WMUserIdentity') - Err.Number: " & Err.Number & vbCrLf & Err.Description
                clsLogger.Add(errorText, True)
                Return Nothing
            End If

            LoginParms.aDomain = Domain
            LoginParms.aServerName = ServerName
            LoginParms.aUserName = UserName
            LoginParms.aPassword = Password


            '--------------------------------------------------------------------------------------
            Dim MY_WD_UserId As Object = windreamConnect.Login(LoginParms)
            If Err.Number <> 0 Then
                errorText = "Error in Connect.Login(aUserId) - Err.Number: " & Err.Number & vbCrLf & Err.Description
                clsLogger.Add(errorText, True)
                Return False
            End If
            ' ------------------- Session --------------------------

            If MY_WD_UserId.aLoggedin = True Then
                MY_WDSESSION = MY_WD_UserId
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            clsLogger.Add("Unexpected Error in GetWMSessionAsUser: " & ex.Message, True)
            Return False
        End Try
    End Function

    Public Shared Function Create_Session() As Object
        Try
            Dim oServBroker As Object = CreateObject("WMOBrws.ServerBrowser")
            ' The server name is passed as the server argument of CreateObject below, so the
            ' session object is created for that machine.
            Dim aServerName As String = oServBroker.GetCurrentServer
            Dim windreamConnect As Object
            Dim aSession As Object 'WINDREAMLib.WMSession
            Try
                windreamConnect = CreateObject("Windream.WMConnect")
            Catch ex As Exception
                clsLogger.Add("Error in Create windreamConnect: " & ex.Message, True)
                Return False
            End Try
            Try
                aSession = CreateObject("Windream.WMSession", aServerName)
            Catch ex As Exception
                clsLogger.Add("Error in Create windream Session: " & ex.Message, True)
                Return False
            End Try
            Try
                windreamConnect.LoginSession(aSession)
                If CBool(aSession.aLoggedin) = True Then
                    MY_WDSESSION = aSession
                    Return True
                Else
                    clsLogger.Add(">> Login on dms-Server failed", True)
                    Return False
                End If
            Catch ex As Exception
                clsLogger.Add("User is already logged in!'" & Err.Description & "'", True)
                If Not IsNothing(MY_WDSESSION) Then
                    Return True
                Else
                    Return False
                End If
            End Try
        Catch ex As Exception
            clsLogger.Add("Unexpected Error in Create Session: " & ex.Message, True)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Daten Type der Vektor feldes
    ''' </summary>
    Public Shared Function Convert_VectorType(ByVal vType As Object, ByVal value As String)
        ' Most codes are the vector flag 4096 plus a base type constant: 4097 is String (1), 4098
        ' is Integer (2), 4099 is Float (3), 4100 is Boolean (4) and 4101 is Date (5). Unknown
        ' codes return the text unchanged.
        Select Case vType
            Case 36865 'Static Text
                Return value
            Case 4097 'Text
                Return value
            Case 4098 'Int
                ' Spaces are removed before CInt, so "1 234" becomes 1234.
                value = value.Replace(" ", "")
                Return CInt(value)
            Case 4099 'Decimal
                value = value.Replace(" ", "")
                ' A comma is read as the decimal separator like a dot, whatever the current
                ' culture. For example, "1 234.5" and "1234,5" both become 1234.5.
                Return Double.Parse(value.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
            Case 4100 'Boolean
                ' CBool and CDate parse with the current culture. Unparsable text throws, and the
                ' caller's Catch handles that.
                Return CBool(value)
            Case 4101 'DateTime
                Return CDate(value)
            Case 4107 ' Int64
                Return Convert.ToInt64(value)
            Case 4103 ' Link
                Return value
            Case Else
                Return value
        End Select
    End Function

    ''' <summary>
    ''' Returns Nothing when nothing is collected or an error occurs, because the Catch has no
    ''' Return and the function result stays at its default.
    ''' </summary>
    Public Shared Function Return_VektorArray(ByVal oDocument As WINDREAMLib.WMObject, ByVal vktIndexName As String, ByVal arr_Indexwerte As Object, ByVal vType As Object) As Object
        Try
            Dim intID As Integer = 0
            Dim VektorArr() As Object
            Dim oValue As Object = oDocument.GetVariableValue(vktIndexName)
            If Not oValue Is Nothing Then
                ' Only array values are handled, whose type name is something like
                ' "System.Object[]". Any other non-null value skips both loops, and Nothing is
                ' returned.
                If oValue.GetType.ToString.Contains("System.Object") Then
                    '--------------- check existing items in vector-field --------------------
                    For Each item In oValue
                        If Not item Is Nothing Then
                            ReDim Preserve VektorArr(intID)
                            VektorArr(intID) = Convert_VectorType(vType, item)
                            intID += 1
                        End If
                    Next
                    '--------------- Fill vector-arr with new items -------------------------------
                    For Each Itemvalue In arr_Indexwerte
                        If Not Itemvalue Is Nothing Then
                            ' Contains compares the converted new value with entries that are
                            ' already converted.
                            If VektorArr Is Nothing OrElse Not VektorArr.Contains(Convert_VectorType(vType, Itemvalue)) Then
                                ReDim Preserve VektorArr(intID)
                                VektorArr(intID) = Convert_VectorType(vType, Itemvalue)
                                intID += 1
                            Else
                                clsLogger.Add(" >> Value '" & Itemvalue.ToString & "' already existing in vectorfield", False)
                            End If
                        End If
                    Next
                End If
            Else
                ' With no stored value, duplicates are still removed among the new values
                ' themselves. For example, {"1","1","2"} with type 4098 gives {1,2}.
                If Not clsLogger.LOG_ERRORS_ONLY Then clsLogger.Add(" >> vectorfield is empty....", False)
                For Each Itemvalue In arr_Indexwerte
                    If Not Itemvalue Is Nothing Then
                        If Not VektorArr Is Nothing Then
                            If Not VektorArr.Contains(Convert_VectorType(vType, Itemvalue)) Then
                                ReDim Preserve VektorArr(intID)
                                VektorArr(intID) = Convert_VectorType(vType, Itemvalue)
                                intID += 1
                            Else
                                clsLogger.Add(" >> Value '" & Itemvalue.ToString & "' already existing in Array", False)
                            End If
                        Else
                            ' The first non-null new value always starts the array, because
                            ' Contains cannot be called on a Nothing array.
                            ReDim Preserve VektorArr(intID)
                            VektorArr(intID) = Convert_VectorType(vType, Itemvalue)
                            intID += 1
                        End If
                    End If
                Next
            End If
            Return VektorArr
        Catch ex As Exception
            ' Conversion errors also end up here, such as a text value in an Int field, and the
            ' whole array is then discarded.
            clsLogger.Add("unexpected error in ClassWindream.Return_VektorArray: " & ex.Message, True)
        End Try
    End Function

End Class
