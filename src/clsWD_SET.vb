' Writes to windream documents through the session held in clsWindream.MY_WDSESSION: creating a
' version, deleting a document, and setting one index value after making sure the document has the
' wanted object type. Each public function drops the first two characters of the given path and
' resolves the document with GetWMObjectByPath. Each reports the outcome as True or False,
' returned as Object because no return type is declared, and most failures are logged through
' clsLogger. IndexFile assigns the object type if the document is still "Standard", saves and
' unlocks it, then passes the single index name and value to RunIndexing as one-element arrays.
' RunIndexing requires an unlocked document, locks it, reads each attribute's type code, converts
' the value or hands vector types to clsWindream helpers, saves after each index and unlocks at
' the end.
Imports WINDREAMLib
Imports System.Runtime.InteropServices

Public Class clsWD_SET

    Const DEBUG As Integer = 0
    Const AUS As Integer = 0
    Const WINDREAM As Integer = 1
    Const VARIABLEN As Integer = 2

    Const WMObjectStreamOpenModeReadWrite As Integer = 2

    ''' <summary>
    ''' Type codes compared with the attribute's dwAttrType value in RunIndexing; plain base types
    ''' use the values 0 to 10.
    ''' </summary>
    Const WMObjectVariableValueTypeUndefined As Integer = 0
    Const WMObjectVariableValueTypeString As Integer = 1
    Const WMObjectVariableValueTypeInteger As Integer = 2
    Const WMObjectVariableValueTypeFloat As Integer = 3
    Const WMObjectVariableValueTypeBoolean As Integer = 4
    Const WMObjectVariableValueTypeDate As Integer = 5
    Const WMObjectVariableValueTypeFixedPoint As Integer = 6
    Const WMObjectVariableValueTypeTimeStamp As Integer = 7
    Const WMObjectVariableValueTypeCurrency As Integer = 8
    Const WMObjectVariableValueTypeTime As Integer = 9
    Const WMObjectVariableValueTypeVariant As Integer = 10

    ''' <summary>
    ''' The base type fills the low 12 bits (&amp;HFFF) and the flags start at &amp;H1000, so a
    ''' vector of strings is &amp;H1000 + 1 = 4097 and a vector of dates is &amp;H1000 + 5 = 4101,
    ''' the whole values that RunIndexing matches.
    ''' </summary>
    Const WMObjectVariableValueTypeMask As Integer = &HFFF

    Const WMObjectVariableValueFlagMask As Integer = &HFFFFF000
    Const WMObjectVariableValueTypeVector As Integer = &H1000
    Const WMObjectVariableValueTypeFulltext As Integer = &H2000
    Const WMObjectVariableValueTypeDefaultValue As Integer = &H4000


    Const REL_Document_AccessRight As String = "AccessRight"
    Const COL_AccessRight_AccessRightID As String = "dwAccessRightID"
    Const COL_AccessRight_AccessRight As String = "dwAccessRight"

    Const REL_AccessRight_UserOrGroup As String = "AccessRightUserOrGroup"

    ''' <summary>
    ''' Access rights are bit flags: Read 1, Write 2 and Admin 4, so AllRights 7 is 1 + 2 + 4.
    ''' </summary>
    Const WMAccessRightUndefined As Integer = 0
    Const WMAccessRightRead As Integer = 1
    Const WMAccessRightWrite As Integer = 2
    Const WMAccessRightAdmin As Integer = 4
    Const WMAccessRightAllRights As Integer = 7


    ''' <summary>
    ''' Creates a new version of the document at WD_File with the given comment and returns True on
    ''' success or False otherwise.
    ''' </summary>
    Public Shared Function Create_Version(ByVal WD_File As String, ByVal Comment As String)


        Dim WMobj As WMObject

        Try

            'BUGFIX 20151218 Den Laufwerksbuchstaben der pDocument.path abschneiden, damit der Pfad in diesem Fall stimmt
            ' 20160126 oder auch nicht, weil ab der zweiten version ohne laufwerksbuchstaben funktioniert der Aufruf von Create_Version nicht mehr
            WD_File = WD_File.Substring(2)

            Try

                WMobj = clsWindream.MY_WDSESSION.GetWMObjectByPath(WMEntity.WMEntityDocument, WD_File)

            Catch ex As Exception
                clsLogger.Add(">> Could not create WMObject in Create_Version for file '" & WD_File & "'", True)
                Return False
            End Try


            ' Version hier erzeugen:
            WMobj.CreateVersion2(False, "HISTORY_New_From_Version", Comment)

            Return True


        Catch ex As Exception
            ' Unlike a failed lookup, errors that land here, such as a failing CreateVersion2 or a
            ' path that is too short, return False without any log entry.
            Return False
        End Try

    End Function


    Public Shared Function Delete_WDFile(ByVal WD_File As String)

        Dim WMobj As WMObject

        Try

            'BUGFIX 20151218 Den Laufwerksbuchstaben der pDocument.path abschneiden, damit der Pfad in diesem Fall stimmt
            ' 20160126 oder auch nicht, weil ab der zweiten version ohne laufwerksbuchstaben funktioniert der Aufruf von Create_Version nicht mehr
            WD_File = WD_File.Substring(2)

            Try

                ' A failed lookup is taken to mean that the document does not exist. It is logged
                ' that way and reported as False, and no delete is attempted.
                WMobj = clsWindream.MY_WDSESSION.GetWMObjectByPath(WMEntity.WMEntityDocument, WD_File)

            Catch ex As Exception
                clsLogger.Add(">> Could not create WMObject for file '" & WD_File & "' - so it is not existing", True)
                Return False
            End Try


            ' Delete errors are caught below and logged with the stripped path and the exception
            ' message, then returned as False.
            WMobj.Delete()

            Return True


        Catch ex As Exception
            clsLogger.Add("Unexpected Error in Delete_WDFile: '" & WD_File & "' " & ex.Message, True)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Sets one index on one document. It first makes sure the document carries _objecttype, then
    ''' passes the write to RunIndexing and returns True or False.
    ''' </summary>
    Public Shared Function IndexFile( _
                                ByVal WD_File As String,
                                ByVal _Indexname As String,
                                ByVal _Value As String,
                                ByVal _objecttype As String)


        Dim arrIndizes() As String = Nothing
        Dim arrValues() As String = Nothing

        Try


            ' Überprüfen ob eine Windream-Client-Session erzeugt wurde
            If IsNothing(clsWindream.MY_WDSESSION) Then
                ' This check runs before any path handling, so without a session the user only
                ' sees a message box and nothing is logged.
                MsgBox("There is no windream session active!", MsgBoxStyle.Critical)
                Return False
            End If


            If clsLogger.LOG_ERRORS_ONLY = False Then
                clsLogger.Add(" >> IndexFile ('" & WD_File & "','" & _Indexname & "','" & _Value & "') was called!")
            End If

            'Pfad und Dateiname bereitstellen
            'BUGFIX 20151218 Den Laufwerksbuchstaben der pDocument.path abschneiden, damit der Pfad in diesem Fall stimmt
            WD_File = WD_File.Substring(2)

            If clsLogger.LOG_ERRORS_ONLY = False Then
                clsLogger.Add(" >> Indexing will be started")
            End If

            ' 1. Das windream-Dokument öffnen
            ' Wichtig: lock-Aufruf notwendig, weil sonst Indizes nicht geschrieben werden können

            Dim oDocument As WMObject

            Try
                oDocument = clsWindream.MY_WDSESSION.GetWMObjectByPath(WMEntity.WMEntityDocument, WD_File)
            Catch ex As Exception
                clsLogger.Add(">> Could not create WMObject-Indexing file '" & WD_File & ": " & ex.Message, True)
                Return False
            End Try

            Try
                ' A failed lock is ignored, and the Save and unlock calls that follow still run
                ' against the document.
                oDocument.lock()
            Catch ex As Exception
                ' save
            End Try


            ' Standard
            If oDocument.aObjectType.aName = "Standard" Then

                Try
                    ' If no object type with that name can be looked up, or the assignment fails,
                    ' the document is saved and unlocked before False is returned, so it is not
                    ' left locked.
                    oDocument.aObjectType = clsWindream.MY_WDSESSION.GetWMObjectByName(WMEntity.WMEntityObjectType, _objecttype)
                Catch ex As Exception
                    clsLogger.Add("Unexpected Error Setting the objecttype' " & _objecttype & "'!", True)
                    clsLogger.Add("Error-Description: " & ex.Message, True)
                    oDocument.Save()
                    oDocument.unlock()
                    Return False
                End Try

                If clsLogger.LOG_ERRORS_ONLY = False Then
                    clsLogger.Add(" >> Objecttype '" & _objecttype & "' was set!")
                End If

            ElseIf oDocument.aObjectType.aName <> _objecttype Then
                Dim _msg As String = String.Format("The file's Objecttype is already set ({0}) and is not matching the passed objecttype ({1}) ", oDocument.aObjectType.aName, _objecttype)
                MsgBox(_msg, MsgBoxStyle.Critical)
                clsLogger.Add(_msg, True)
                oDocument.Save()
                oDocument.unlock()
                Return False
            End If


            Try
                ' This Save stores the object type change, so the change stays even if the value
                ' later turns out to be Nothing or the index write fails.
                oDocument.Save()
            Catch ex As Exception
                oDocument.unlock()
                Return False
            End Try


            Try
                ' Unlocking must happen before RunIndexing, which returns False when it finds the
                ' document still locked. A failure here is swallowed, so it only shows up at that
                ' check.
                oDocument.unlock()
            Catch ex As Exception
                ' just ignore this
            End Try

            If clsLogger.LOG_ERRORS_ONLY = False Then
                clsLogger.Add(" >> File saved / Unlock done")
            End If
            ' 3. Bereitstellen und aufbereiten der zu setzenden Indizierungswerte

            If clsWD_GET.GetTypeOfIndexAsIntByName(_Indexname) = WMObjectVariableValueTypeVector _
                Or clsWD_GET.GetTypeOfIndexAsIntByName(_Indexname) = WMObjectVariableValueTypeVector + WMObjectVariableValueTypeString Then

                If clsLogger.LOG_ERRORS_ONLY = False Then
                    clsLogger.Add(" >> type vectorfield")
                End If

                If _Value Is Nothing Then
                    Return False
                Else
                    If clsLogger.LOG_ERRORS_ONLY = False Then
                        clsLogger.Add(" >> value for indexing: " & _Value)
                    End If
                End If

            Else

                If clsLogger.LOG_ERRORS_ONLY = False Then
                    clsLogger.Add(" >> value before checking: " & _Value)
                End If

                If _Value Is Nothing Then
                    Return False
                Else
                    If clsLogger.LOG_ERRORS_ONLY = False Then
                        clsLogger.Add(" >> value for indexing: " & _Value)
                    End If
                End If

            End If

            ' 4. Durchlaufen der Indizierungswerte und Erzeugung der Index- und Wertearrays

            arrIndizes = Nothing
            arrValues = Nothing
            ' ReDim Preserve on arrays that were just set to Nothing simply creates one-element
            ' arrays, pairing _Indexname with _Value at position 0 as RunIndexing expects.
            ReDim Preserve arrIndizes(0 To 0)
            ReDim Preserve arrValues(0 To 0)

            arrIndizes(0) = _Indexname
            arrValues(0) = _Value

            ' 5. SetVariableValue in jedem Pfleger über entsprechenden Index,
            ' erhält ein Array mit Index- und Wertearray als Übergabeparameter

            Return RunIndexing(oDocument, arrIndizes, arrValues)


        Catch ex As Exception
            ' Exceptions outside the inner Try blocks end here and are logged, for example from
            ' Substring on a short path or from reading aObjectType.
            clsLogger.Add("Unexpected Error in IndexFile: the file' " & WD_File & "' could not be indexed!", True)
            clsLogger.Add("Error-Description: " & ex.Message, True)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Writes each name in Indizes to oDocument with the value at the same position in aValues,
    ''' converting by the attribute's type code and saving after every index. If either array is
    ''' Nothing, the If is skipped and the function ends without a Return, so its result is Nothing
    ''' rather than False.
    ''' </summary>
    Private Shared Function RunIndexing(oDocument As WMObject, Indizes As String(), aValues As Object())

        Try

            ' Alle zu indizierenden Werte
            If Indizes IsNot Nothing And aValues IsNot Nothing Then

                ' Das windream-Dokument abschliessend indizieren
                If Not oDocument.aLocked Then
                    ' lock
                    oDocument.lock()
                Else
                    ' A document that is already locked is refused and not unlocked here, so
                    ' callers must release any lock first, as IndexFile does.
                    clsLogger.Add(" >> document is locked!")
                    Return False
                End If

                ' position counts the loop passes so that Indizes(position) and aValues(position)
                ' stay paired. aValues must be at least as long as Indizes, or aValues(position)
                ' throws.
                Dim position As Integer = 0

                ' This check only logs, and the empty value still goes on to the conversion below.
                ' For an integer field, CInt of an empty string throws and the outer Catch handles
                ' it.
                If aValues.Length = 1 And aValues(0) = "" Then
                    If clsLogger.LOG_ERRORS_ONLY = False Then
                        clsLogger.Add(" >> Indexvalue is empty - No indexing")
                    End If
                End If


                For Each strIndex As String In Indizes

                    ' Indexwert auslesen
                    Dim aValue As Object


                    If clsLogger.LOG_ERRORS_ONLY = False Then
                        clsLogger.Add(" ")
                        clsLogger.Add(" >> Indexing of index '" & strIndex & "'")
                    End If


                    ' Indizes(position) is the same name as strIndex because position counts the
                    ' passes. An unknown name throws into the outer Catch, which saves, unlocks
                    ' and returns False.
                    Dim oWMIndex = clsWindream.MY_WDSESSION.GetWMObjectByName(WMEntity.WMEntityAttribute, Indizes(position))


                    ' dwAttrType holds the combined code, with the base type in the low bits and
                    ' flags such as the vector flag above them. The Select Case below matches it
                    ' as a whole value.
                    Dim vType = oWMIndex.getVariableValue("dwAttrType")

                    ' Flags auf False vorbelegen
                    Dim m_IntegerFeld As Boolean = False
                    ' Each flag selects a second conversion at write time, so a value converted in
                    ' the Select Case is converted again just before SetVariableValue.
                    Dim m_DatumsFeld As Boolean = False
                    Dim m_Festkommafeld As Boolean = False
                    Dim m_BooleanWert As Boolean = False


                    ' tmpwert is the raw value for this position, and the vector branches pass it
                    ' on unconverted.
                    Dim tmpwert = aValues(position)
                    Dim VektorIndex As Boolean = False


                    Select Case vType

                        Case WMObjectVariableValueTypeString

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex WMObjectVariableValueTypeString")
                            End If
                            aValue = CStr(tmpwert)

                        Case WMObjectVariableValueTypeInteger

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex WMObjectVariableValueTypeInteger")
                            End If

                            ' Spaces are removed first, so grouped digits such as "1 000" become
                            ' "1000" before the numeric check.
                            tmpwert = tmpwert.ToString.Replace(" ", "")

                            ' The warning is logged only when LOG_ERRORS_ONLY is False. A
                            ' non-numeric value still reaches CInt, which throws into the outer
                            ' Catch.
                            If Not IsNumeric(tmpwert) Then
                                If clsLogger.LOG_ERRORS_ONLY = False Then
                                    clsLogger.Add(" >> Attention: Value '" & tmpwert & "' can not be converted to integer!")
                                End If
                            End If
                            ' CInt rounds fractional text to even, so "12.5" becomes 12 and "13.5"
                            ' becomes 14. This field then takes the m_IntegerFeld branch at write
                            ' time, where CInt is applied again.
                            aValue = CInt(tmpwert)
                            m_IntegerFeld = True

                        Case WMObjectVariableValueTypeFloat

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex WMObjectVariableValueTypeFloat")
                            End If

                            tmpwert = tmpwert.ToString.Replace(" ", "")
                            ' CDbl reads the text with the current culture's decimal separator.
                            ' Text it cannot parse ends in the outer Catch.
                            aValue = CDbl(tmpwert)

                        Case WMObjectVariableValueTypeFixedPoint

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex WMObjectVariableValueTypeFixedPoint")
                            End If

                            tmpwert = tmpwert.ToString.Replace(" ", "")
                            aValue = CDbl(tmpwert)
                            ' Fixed-point values are written through the m_Festkommafeld branch,
                            ' which removes spaces again and writes CDbl of the text.
                            m_Festkommafeld = True

                        Case WMObjectVariableValueTypeBoolean

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex WMObjectVariableValueTypeBoolean")
                            End If

                            ' CBool accepts "True" or "False" and numeric text, where any non-zero
                            ' number gives True. Other text throws to the outer Catch.
                            aValue = CBool(tmpwert)
                            m_BooleanWert = True

                        Case WMObjectVariableValueTypeDate

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex WMObjectVariableValueTypeDate")
                            End If

                            ' Dates are kept as given here and converted with CDate only at write
                            ' time, where a failure is caught by the inner Catch.
                            m_DatumsFeld = True
                            aValue = tmpwert

                        Case WMObjectVariableValueTypeTimeStamp

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex WMObjectVariableValueTypeTimeStamp")
                            End If

                            ' Timestamps are written as a Double through the final Else branch,
                            ' because no flag is set for them.
                            aValue = CDbl(tmpwert)

                        Case WMObjectVariableValueTypeCurrency

                            ' This log line does not check LOG_ERRORS_ONLY, so it is written even
                            ' when only errors are being logged.
                            clsLogger.Add(" - type of windreamIndex WMObjectVariableValueTypeCurrency")
                            ' CurrencyWrapper makes the Decimal marshal as a COM currency value
                            ' when it is passed to SetVariableValue.
                            aValue = New CurrencyWrapper(CDec(tmpwert))

                        Case WMObjectVariableValueTypeTime

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex WMObjectVariableValueTypeTime")
                            End If

                            ' Time values are passed to SetVariableValue unchanged.
                            aValue = tmpwert

                        Case WMObjectVariableValueTypeVariant

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex WMObjectVariableValueTypeVariant")
                            End If

                            aValue = CStr(tmpwert)

                        ' &H2000 matches only as the whole code; a code that combines it with a
                        ' base type falls to Case Else.
                        Case WMObjectVariableValueTypeFulltext

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex WMObjectVariableValueTypeFulltext")
                            End If

                            aValue = CStr(tmpwert)

                        ' Vector codes only set VektorIndex and leave aValue unassigned. Their
                        ' conversion happens later in clsWindream.Convert_VectorType.
                        Case WMObjectVariableValueTypeVector + WMObjectVariableValueTypeString

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex 4097 Vektor alphanumerisch")
                            End If
                            VektorIndex = True

                        Case WMObjectVariableValueTypeVector + WMObjectVariableValueTypeInteger

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex 4098 Vektor Numerisch")
                            End If

                            VektorIndex = True

                        Case WMObjectVariableValueTypeVector + WMObjectVariableValueTypeFloat

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex 4099 Vektor Kommazahl")
                            End If

                            VektorIndex = True

                        Case WMObjectVariableValueTypeVector + WMObjectVariableValueTypeBoolean

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex 4100 Vektor Boolean")
                            End If

                            VektorIndex = True


                        Case WMObjectVariableValueTypeVector + WMObjectVariableValueTypeDate

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex 4101 Vektor Date")
                            End If

                            VektorIndex = True


                        Case WMObjectVariableValueTypeVector + WMObjectVariableValueTypeTimeStamp

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex 4103 Vektor DateTime")
                            End If

                            VektorIndex = True

                        ' This literal code is handled like the vector codes above.
                        Case 4107

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex 4107 Integer 64bit")
                            End If
                            VektorIndex = True

                        Case 36865

                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> type of windreamIndex 36865 Vektor alphanumerisch")
                            End If
                            VektorIndex = True

                        Case Else

                            If clsLogger.LOG_ERRORS_ONLY = False Then clsLogger.Add(" >> Typ des windream-Indexes konnte nicht bestimmt werden!")
                            If clsLogger.LOG_ERRORS_ONLY = False Then clsLogger.Add(" >> Versuch des Auslesens (vType): " & vType, True)
                            ' Unknown type codes fall back to an empty string, which the final
                            ' Else branch then writes as is.
                            aValue = ""
                    End Select

                    ' Vector indices skip this block because their aValue is Nothing and ToString
                    ' would throw.
                    If VektorIndex = False Then

                        If Not aValue.ToString Is Nothing Then
                            If clsLogger.LOG_ERRORS_ONLY = False Then
                                clsLogger.Add(" >> Converted valuet: '" & aValue.ToString & "'")
                            End If
                        End If

                    End If


                    If VektorIndex = False Then


                        ' Wichtig: "NULL" Werte führen zu einem Fehler bei SetVariableValue, daher vorher checken!


                        Try

                            If Not aValue.ToString Is Nothing Then
                                If clsLogger.LOG_ERRORS_ONLY = False Then
                                    clsLogger.Add(" >> Now: oDocument.SetVariableValue(" & strIndex & ", " & aValue.ToString & ")")
                                End If
                                ' SetVariableValue in jedem Pfleger über entsprechenden Index
                                ' During write - try to convert the value to the correct datatype for windream file-index
                                If m_IntegerFeld Then

                                    ' aValue already holds an Integer here, so the round trip
                                    ' through text gives back the same number.
                                    aValue = aValue.ToString.Replace(" ", "")
                                    oDocument.SetVariableValue(strIndex, CInt(aValue))


                                ElseIf m_DatumsFeld Then

                                    oDocument.SetVariableValue(strIndex, CDate(aValue))


                                ElseIf m_BooleanWert Then

                                    oDocument.SetVariableValue(strIndex, CBool(aValue))


                                ElseIf m_Festkommafeld Then

                                    aValue = aValue.ToString.Replace(" ", "")
                                    oDocument.SetVariableValue(strIndex, CDbl(aValue))

                                    ' in allen anderen Fällen alles als String
                                Else

                                    ' All other types are written exactly as the Select Case
                                    ' converted them, including Double, CurrencyWrapper and String
                                    ' values.
                                    oDocument.SetVariableValue(strIndex, aValue)

                                End If

                                ' Das windream-Dokument abschliessend indizieren
                                oDocument.Save()


                                If clsLogger.LOG_ERRORS_ONLY = False Then
                                    clsLogger.Add(" >> index '" & strIndex & "' was written")
                                    clsLogger.Add("")
                                End If
                            Else
                                clsLogger.Add(" >> No indexvalue exists")
                            End If


                        Catch ex As Exception
                            ' A write failure is logged, earlier indices are saved, the document
                            ' is unlocked and False is returned. Indices later in the array are
                            ' not written.
                            clsLogger.Add("Unexpected Error in SetVariableValue für Index '" & strIndex & "': " & ex.Message, True)
                            oDocument.Save()
                            oDocument.unlock()
                            Return False

                        End Try

                    Else

                        If clsLogger.LOG_ERRORS_ONLY = False Then clsLogger.Add(" >> Vectorfield: Preparing of Array")

                        Dim aValueBereit(0 To 0) As Object
                        Dim aWDWerte As Object()

                        ' Only a single value is handled. When aValues holds more than one value,
                        ' a vector index is skipped with no write and no log entry.
                        If aValues.Length = 1 Then
                            If clsLogger.LOG_ERRORS_ONLY = False Then clsLogger.Add(" >> Vectorfield will be filled with ONE VALUE")

                            ' Convert_VectorType receives the full type code and the raw value.
                            ' Its result becomes element 0 of the array passed to
                            ' Return_VektorArray together with the document and the index name.
                            aValueBereit(0) = clsWindream.Convert_VectorType(vType, tmpwert)
                            If clsLogger.LOG_ERRORS_ONLY = False Then clsLogger.Add(" >> Converted Value: " & aValueBereit(0).ToString)

                            aWDWerte = clsWindream.Return_VektorArray(oDocument, strIndex, aValueBereit, vType)

                            ' When Return_VektorArray returns Nothing, nothing is written for this
                            ' index and the loop moves on.
                            If Not aWDWerte Is Nothing Then
                                ' The returned elements are copied into a new Object array of the
                                ' same length, and that array is what SetVariableValue receives.
                                ReDim aValueBereit(0 To aWDWerte.Length - 1)
                                Array.Copy(aWDWerte, aValueBereit, aWDWerte.Length)

                                oDocument.SetVariableValue(strIndex, aValueBereit)
                                If clsLogger.LOG_ERRORS_ONLY = False Then
                                    clsLogger.Add(" >> Vectorindex '" & strIndex & "' was written")
                                    clsLogger.Add("")
                                End If
                                oDocument.Save()
                            End If

                        End If

                    End If

                    ' Incrementing at the end of each pass keeps position aligned with strIndex
                    ' for the next pass.
                    position = position + 1
                Next


                ' This line is reached only after every index has been processed. This unlock
                ' pairs with the lock taken before the loop.
                oDocument.unlock()
                If clsLogger.LOG_ERRORS_ONLY = False Then
                    clsLogger.Add(" >> ...and unlock.")
                End If

                Return True

            End If


        Catch ex As Exception
            clsLogger.Add("Unexpected Error in ClassNiWindream.RunIndexing: " & ex.Message, True)
            ' Saving and unlocking here means a lookup or conversion failure inside the loop does
            ' not leave the document locked. Indices saved on earlier passes remain.
            oDocument.Save()
            oDocument.unlock()
            Return False
        End Try


    End Function

End Class
