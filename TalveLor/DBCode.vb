Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OleDb

Friend Class DBCode
    ''' <summary>
    ''' Shared by every method below. OpenDBConnection creates it when it is Nothing, and
    ''' CloseDBConnection sets it back to Nothing, so the next open builds a new instance.
    ''' </summary>
    Friend Shared moKHD As GalvoNix.KHData = Nothing
    Friend Shared mnLastErrorCode As Integer
    Friend Shared msLastError As String

    ''' <summary>
    ''' Returns True only when EvlavelConnection gives a connection that is already Open. This
    ''' method never calls Open itself, and an exception while reading the property also gives
    ''' False.
    ''' </summary>
    Friend Shared Function OpenDBConnection() As Boolean
        Dim oCon As OleDbConnection

        If moKHD Is Nothing Then moKHD = New GalvoNix.KHData

        Try
            oCon = moKHD.EvlavelConnection
        Catch ex As Exception
            OpenDBConnection = False
            Exit Function
        End Try
        If oCon Is Nothing Then
            OpenDBConnection = False
            Exit Function
        End If
        If oCon.State <> ConnectionState.Open Then
            OpenDBConnection = False
            Exit Function
        Else
            OpenDBConnection = True
        End If

    End Function

    ''' <summary>
    ''' Returns True when there is nothing to close, so a second call in a row does nothing. If
    ''' CloseConnection throws, the result is False and moKHD keeps its instance.
    ''' </summary>
    Friend Shared Function CloseDBConnection() As Boolean
        Try
            If moKHD Is Nothing Then Return True
            moKHD.CloseConnection()
            moKHD = Nothing
            CloseDBConnection = True
        Catch ex As Exception
            CloseDBConnection = False
        End Try

    End Function

    ''' <summary>
    ''' Fills a single table named "dataset". On failure it returns Nothing with the reason in
    ''' msLastError. The Finally closes the connection after success too, and also after the Exit
    ''' Function in the catch.
    ''' </summary>
    Public Shared Function GetDataSet(sql As String) As DataSet
        Dim oDa As OleDbDataAdapter
        Dim oCd As OleDbCommand
        Dim oDS As New DataSet

        msLastError = ""
        Try
            If OpenDBConnection() = True Then
                oCd = New OleDbCommand(sql, moKHD.EvlavelConnection)
                oDa = New OleDbDataAdapter(oCd)
                oDa.Fill(oDS, "dataset")
                GetDataSet = oDS
            Else
                ' moKHD is never Nothing here, since OpenDBConnection created it before it could
                ' fail.
                msLastError = moKHD.KHError
                GetDataSet = Nothing
            End If
        Catch ex As Exception
            msLastError = ex.Message
            GetDataSet = Nothing
            Exit Function
        Finally
            CloseDBConnection()

        End Try

    End Function

    ''' <summary>
    ''' Works like GetDataSet, but moKHD stays open for later calls and msLastError is neither
    ''' cleared nor set.
    ''' </summary>
    Public Shared Function GetDataSetStayConnected(sql As String) As DataSet
        Dim oDa As OleDbDataAdapter
        Dim oCd As OleDbCommand
        Dim oDS As New DataSet

        Try
            If OpenDBConnection() = True Then
                oCd = New OleDbCommand(sql, moKHD.EvlavelConnection)
                oDa = New OleDbDataAdapter(oCd)
                oDa.Fill(oDS, "dataset")
                GetDataSetStayConnected = oDS
            Else
                GetDataSetStayConnected = Nothing
            End If
        Catch ex As Exception
            GetDataSetStayConnected = Nothing
            Exit Function
        End Try

    End Function

    Public Shared Function ExecuteQuery(sql As String) As Boolean
        mnLastErrorCode = 0
        msLastError = ""
        Try

            If OpenDBConnection() = True Then
                ExecuteQuery = moKHD.RunSQLCommand(sql)
                If ExecuteQuery = False Then
                    mnLastErrorCode = moKHD.KHErrorCode
                    msLastError = moKHD.KHError
                    ' This close runs, and then the close in Finally runs too; that second call
                    ' finds moKHD Nothing and returns at once.
                    CloseDBConnection()
                    Return False
                End If
            Else
                Return False
            End If
            CloseDBConnection()
            Return True

        Catch ex As Exception
            ' An exception returns False with both error fields still empty.
            Return False
        Finally
            CloseDBConnection()

        End Try

    End Function

    ''' <summary>
    ''' moKHD and its connection remain in place until CloseDBConnection is called.
    ''' </summary>
    Public Shared Function ExecuteQueryStayConnected(sql As String) As Boolean
        mnLastErrorCode = 0
        msLastError = ""
        Try

            If OpenDBConnection() = True Then
                ExecuteQueryStayConnected = moKHD.RunSQLCommand(sql)
                If ExecuteQueryStayConnected = False Then
                    mnLastErrorCode = moKHD.KHErrorCode
                    msLastError = moKHD.KHError
                    Return False
                End If
            Else
                Return False
            End If

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
