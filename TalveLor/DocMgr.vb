Option Explicit On

Imports System.Data.OleDb
Imports TalveLor.ResCode
Imports TalveLor.DBCode

' Provides the interface for EvlaVel using the Document manager
Public Class DocMgr

    ' Stores whether iManage checked or not
    Private mbIManageChecked As Boolean = False

    ' Stores whether iManage is active
    Private mbIManageActive As Boolean = False

    ''' <summary>
    ''' Set in ShowDocMgr from the Evlavel exe path, adding a backslash if it has none and then
    ''' "sam.ini", so a path of "Evlavel" becomes "Evlavel\sam.ini".
    ''' </summary>
    Private msSamIni As String
    Private msConsoleIni As String

    ''' <summary>
    ''' Filled from the first row of the GetLogon result and passed on to the DocMgrMain window.
    ''' </summary>
    Private msCurrentHandler As String = ""
    Private msCurrentHandlerTeam As String = ""
    Private msCurrentHandlerName As String = ""
    Private msCurrentHandlerEmail As String = ""
    Private msDocumentNamingMethod As String = ""

    Public Property IManageActive As Boolean
        Get
            ' Returns whether iManage is active
            Return mbIManageActive
        End Get
        Set(ByVal value As Boolean)
            ' Setting this marks iManage as checked, so ShowDocMgr skips the slow CheckIManage
            ' call and uses this value.
            mbIManageChecked = True
            mbIManageActive = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False without showing any window if the connection or the logon lookup fails, and
    ''' returns True once the DocMgrMain dialog has closed.
    ''' </summary>
    Public Function ShowDocMgr(sCaseCode As String) As Boolean

       ' Picks up specified context data and hands off to the Document Manager

        Dim loConn As OleDbConnection = Nothing
        Dim lbCancelled As Boolean

        Skin.LoadSkin()

        ' Only check if iManage is active - takes time
        If mbIManageChecked = False Then
            ' mbIManageChecked is not set here, so this check runs again on each call until the
            ' IManageActive property is assigned.
            mbIManageActive = IManageHandler.CheckIManage()
        End If

        ' Connect to the database
        lbCancelled = False
        ' The error code is read even when OpenDBConnection returns False, and any exception while
        ' reading the KH settings also cancels.
        Try

            If DBCode.OpenDBConnection Then
                loConn = DBCode.moKHD.EvlavelConnection
            End If

            If DBCode.moKHD.KHErrorCode <> 0 Then
                lbCancelled = True
            End If

            If lbCancelled = False Then
                If loConn Is Nothing Then
                    lbCancelled = True
                Else
                    ' A connection that exists but is not open counts as a failure, just as a
                    ' missing one does.
                    If loConn.State <> ConnectionState.Open Then
                        lbCancelled = True
                    End If
                End If
            End If
            If lbCancelled = False Then

                msSamIni = DBCode.moKHD.EvlavelExePath()
                ' Only one backslash is added, so a path that already ends in one is not doubled.
                If Right(msSamIni, 1) <> "\" Then
                    msSamIni = msSamIni & "\"
                End If
                msSamIni = msSamIni & "sam.ini"
                msConsoleIni = DBCode.moKHD.EvlavelConsole

            End If
        Catch ex As Exception
            ' Something wrong with KH Integration
            lbCancelled = True
        End Try

        If lbCancelled = True Then
            Return False
        End If

        msDocumentNamingMethod = DBCode.moKHD.DocumentNamingMethod()

        ' Check the iDocMgr_is_BDIM column is set correctly
        Dim lsSQL As String = ResCode.GetSQLStatement("CheckBDIMDocColumn")
        ' The StayConnected calls keep the connection opened above alive across both queries, so
        ' every exit path below must call CloseDBConnection.
        DBCode.ExecuteQueryStayConnected(lsSQL)

        ' Get logon record for current user
        Dim asParams(0) As String
        asParams(0) = DBCode.moKHD.CurrentLogon

        Dim loDataSet As DataSet
        Dim loRow As DataRow

        lsSQL = ResCode.GetSQLStatement("GetLogon", asParams)

        loDataSet = Nothing
        loRow = Nothing
        Try

            loDataSet = DBCode.GetDataSetStayConnected(lsSQL)

            ' No table or no row means there is no logon record for the current user, so the
            ' connection is closed and no window is shown.
            If loDataSet.Tables.Count = 0 Then
                loDataSet = Nothing
                GC.Collect()
                DBCode.CloseDBConnection()
                Return False
            End If
            If loDataSet.Tables(0).Rows.Count = 0 Then
                Try
                    loDataSet.Dispose()
                Catch ex As Exception

                End Try
                loDataSet = Nothing
                GC.Collect()
                DBCode.CloseDBConnection()
                Return False
            End If

            ' Only the first row is used if the logon matches more than one.
            loRow = loDataSet.Tables(0).Rows(0)
            msCurrentHandler = loRow("CODE").ToString
            msCurrentHandlerEmail = loRow("EMAIL").ToString
            msCurrentHandlerName = loRow("NAME").ToString
            msCurrentHandlerTeam = loRow("TEAM").ToString

            loRow = Nothing

            Try
                loDataSet.Dispose()
            Catch ex As Exception

            End Try
            loDataSet = Nothing
            GC.Collect()
        Catch ex As Exception
            If loRow IsNot Nothing Then
                loRow = Nothing
            End If
            If loDataSet IsNot Nothing Then
                Try
                    loDataSet.Dispose()
                Catch ex2 As Exception

                End Try
            End If
            GC.Collect()
            DBCode.CloseDBConnection()
            Return False
        End Try

        ' The connection is closed before the modal window opens, so it is not held while the user
        ' works.
        DBCode.CloseDBConnection()

        ' create Document Library Main window:
        Dim loDocMgr As New DocMgrMain()

        ' DocMgrMain gets its context only through these fields, so they must all be set before
        ' ShowDialog.
        loDocMgr.msSamIni = msSamIni
        loDocMgr.msConsoleIni = msConsoleIni
        loDocMgr.msCurrentHandler = msCurrentHandler
        loDocMgr.msCurrentHandlerEmail = msCurrentHandlerEmail
        loDocMgr.msCurrentHandlerName = msCurrentHandlerName
        loDocMgr.msCurrentHandlerTeam = msCurrentHandlerTeam
        loDocMgr.msDocumentNamingMethod = msDocumentNamingMethod
        loDocMgr.mbIManageActive = mbIManageActive

        loDocMgr.CaseCode = sCaseCode

        ' ShowDialog blocks until the window closes, and its result is not passed back to the
        ' caller.
        loDocMgr.ShowDialog()

        loDocMgr = Nothing
        GC.Collect()

        Return True

    End Function


End Class
