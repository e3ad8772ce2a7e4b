' Main is the program's entry point: it sets the thread culture's short date pattern, loads the
' skin and opens the database connection through DBCode. A failure on any check fills a
' ConnectionErrors window with connection details and accumulated exception text, shows it modally
' and returns. On success it looks up the current logon, and a failed query or a missing row also
' ends with the error window. Only a found logon leads to closing the connection and opening
' DocMgr with the document id from the first command-line argument.
Imports System.Data
Imports TalveLor

Module Globals

    ''' <summary>
    ''' WPF windows need a single-threaded apartment on the thread that creates them.
    ''' </summary>
    <STAThread()> _
    Sub Main()

        Dim psMessage As String = ""
        ' Copies the current culture so that only the short date pattern changes: day, abbreviated
        ' month name, four-digit year.
        Dim oCulture As New Globalization.CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        oCulture.DateTimeFormat.ShortDatePattern = "dd MMM yyyy"
        System.Threading.Thread.CurrentThread.CurrentCulture = oCulture

        Skin.LoadSkin()

        Dim oFrm As ConnectionErrors
        Dim Conn As System.Data.OleDb.OleDbConnection = Nothing
        Dim oFr As DocMgr
        Dim psDocId As String
        Dim pasArgs As String()

        Dim bError As Boolean = False
        Try
            ' Conn is assigned only when the open reports success; otherwise it stays Nothing and
            ' the checks below flag an error.
            If DBCode.OpenDBConnection() Then
                Conn = DBCode.moKHD.EvlavelConnection
            End If

            ' The error code is checked whatever OpenDBConnection returned, and the message starts
            ' with that code.
            If DBCode.moKHD.KHErrorCode <> 0 Then
                bError = True
                psMessage = DBCode.moKHD.KHErrorCode.ToString() + " - Connection failed"
            End If

            If bError = False Then
                ' A missing or non-open connection counts as an error even when no message was
                ' recorded.
                If Conn Is Nothing Then
                    bError = True
                Else
                    If Conn.State <> System.Data.ConnectionState.Open Then
                        bError = True
                    End If
                End If
            End If

        Catch ex As Exception
            ' Each entry is the full exception text followed by its message, with entries
            ' separated by a blank line.
            If psMessage <> "" Then
                psMessage += vbNewLine + vbNewLine
            End If
            psMessage += ex.ToString() + " - " + ex.Message
            bError = True
        End Try

        ' The window is built even on success, because the logon-failure branches below reuse it.
        oFrm = New ConnectionErrors
        oFrm.ErrTitle = "Connection problem"

        oFrm.ErrDetail = ResCode.GetError("ConnectionFailure", "Evlavel")
        ' Each detail read sits in its own Try, so one failing getter leaves that field empty
        ' without losing the others.
        If DBCode.moKHD IsNot Nothing Then
            For Each objException In DBCode.moKHD.ExceptionList
                If psMessage <> "" Then
                    psMessage += vbNewLine + vbNewLine
                End If
                psMessage += objException.ToString + " - " + objException.Message
            Next
            Try
                oFrm.ConsoleINI = DBCode.moKHD.EvlavelConsole
                oFrm.ConsoleINIExists = System.IO.File.Exists(oFrm.ConsoleINI)
            Catch ex As Exception
            End Try

            Try
                oFrm.SAMINI = DBCode.moKHD.EvlavelExePath & "\SAM.ini"
                oFrm.SAMINIExists = System.IO.File.Exists(oFrm.SAMINI)
            Catch ex As Exception
            End Try

            Try
                oFrm.EvlavelServer = DBCode.moKHD.EvlavelServer
            Catch ex As Exception

            End Try

            Try
                oFrm.EvlavelDatabase = DBCode.moKHD.EvlavelDatabase
            Catch ex As Exception

            End Try

            Try
                oFrm.EvlavelProvider = DBCode.moKHD.EvlavelProvider
            Catch ex As Exception

            End Try


            Try
                oFrm.CurrentLogon = DBCode.moKHD.CurrentLogon
            Catch ex As Exception

            End Try

            oFrm.ErrorList = psMessage

        End If

        ' Showing the dialog and leaving Main ends the program.
        If bError Then

            oFrm.ShowDialog()
            Exit Sub
        Else
            Dim psSQL As String = ResCode.GetSQLStatement("GetLogon", DBCode.moKHD.CurrentLogon)

            Dim DSLogon As DataSet
            Dim drLogon As DataRow
            Try
                DSLogon = DBCode.GetDataSetStayConnected(psSQL)

                ' With no tables, the window keeps the connection-failure detail; with zero rows,
                ' both texts are replaced by the logon message.
                If DSLogon.Tables.Count = 0 Then
                    oFrm.ShowDialog()
                    Exit Sub
                Else
                    If DSLogon.Tables(0).Rows.Count = 0 Then
                        oFrm.ErrDetail = "Logon was unsuccesful"
                        oFrm.ErrorList = "Logon " + ControlChars.Quote + DBCode.moKHD.CurrentLogon + ControlChars.Quote + " was not found in your database. Please make sure that you are connected to the correct Evlavel database. Please check your connection details above or contact your IT Department."
                        oFrm.ShowDialog()
                        Exit Sub
                    End If

                    drLogon = DSLogon.Tables(0).Rows(0)
                End If

            Catch ex As Exception
                If psMessage <> "" Then
                    psMessage += vbNewLine + vbNewLine
                End If
                psMessage += ex.ToString() + " - " + ex.Message
                oFrm.ErrDetail = "Logon was unsuccesful"
                oFrm.ErrorList = psMessage
                oFrm.ShowDialog()
                Exit Sub
            End Try
        End If

        ' Reached only after a logon row was found; the error window is then dropped without being
        ' shown.
        DBCode.CloseDBConnection()
        oFrm = Nothing
        GC.Collect()

        oFr = New DocMgr
        oFr.IManageActive = IManageHandler.CheckIManage
        pasArgs = System.Environment.GetCommandLineArgs()

        psDocId = ""
        Try
            ' Element 0 is the executable path, so element 1 is the first user argument; without
            ' it the index error is caught and the id stays empty.
            psDocId = pasArgs(1).Replace(ControlChars.Quote, "")
        Catch ex As Exception

        End Try

        ' DocMgr receives an empty id when no argument was given.
        oFr.ShowDocMgr(psDocId)
        oFr = Nothing
        GC.Collect()

    End Sub

End Module
