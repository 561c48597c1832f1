''' <summary>
''' Appends messages to a shared in-memory buffer and, when a log path is set, writes the whole
''' buffer to that file, opening and closing the file for each write. A failed write sets a shared
''' flag, after which messages are only buffered. A failed open sets the same flag before its error
''' is reported, so the report does not start another write.
''' </summary>
Public Class clsLogger
    Public Shared LOGFILE_PATH
    Private Shared StreamWriter As IO.StreamWriter = Nothing
    Private Shared errorLogging As Boolean = False
    Public Shared LOGG_MSG As String
    Public Shared LOG_ERRORS_ONLY As Boolean = False

    Public Shared Function Add(information As String, Optional ACHTUNG As Boolean = True)
        Dim tobeLogged As String = ""

        ' Text that could not be written stays in LOGG_MSG and is written together with the next
        ' message.
        If LOGG_MSG <> "" Then
            LOGG_MSG &= vbCrLf
        End If

        If ACHTUNG Then
            tobeLogged &= "#ATTENTION# (" & Date.Now & "): "
        End If

        tobeLogged &= information

        LOGG_MSG &= tobeLogged

        If Not IsNothing(LOGFILE_PATH) And errorLogging = False Then
            ' An empty path returns True without writing, and the buffer keeps growing.
            If LOGFILE_PATH <> "" Then
                If write_logfile(LOGG_MSG) = True Then
                    LOGG_MSG = ""
                    Return True
                Else
                    errorLogging = True
                    Return False
                End If
            End If
            Return True
        End If

        Return False
    End Function

    Private Shared Function write_logfile(information As String)

        If OpenFile() Then
            Try
                StreamWriter.WriteLine(information)
                CloseFile()
                Return True
            Catch ex As Exception

                Return False

            End Try
        Else
            Add("Could not write in logfile", True)
            Return False
        End If
    End Function

    Private Shared Function OpenFile()
        Try
            If LOGFILE_PATH <> Nothing Then
                Dim filepath As String = LOGFILE_PATH
                ' Appending an empty string creates the file if it is missing, before the writer
                ' opens it in append mode.
                My.Computer.FileSystem.WriteAllText(filepath, String.Empty, True)
                StreamWriter = New IO.StreamWriter(filepath, True, System.Text.Encoding.UTF8)
            End If


            If StreamWriter IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Set before calling Add, so the nested call only buffers and does not try to open the
            ' file again.
            errorLogging = True
            Add("Could not open logfile: " & ex.Message, True)
            Return False
        End Try
    End Function

    Private Shared Sub CloseFile()
        If StreamWriter IsNot Nothing = True Then
            StreamWriter.Close()
            StreamWriter = Nothing
        End If
    End Sub
End Class
