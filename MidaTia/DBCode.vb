Imports System.Data
Imports System.Data.OleDb
Imports GalvoNix

''' <summary>
''' Shared helper around a single KHData instance; every read and write below goes through moKHD.
''' </summary>
Friend Class DBCode

#Region " Declarations "

    ''' <summary>
    ''' Created on demand by OpenDBConnection and reset to Nothing by CloseDBConnection, so the next
    ''' open builds a new KHData.
    ''' </summary>
    Friend Shared moKHD As KHData = Nothing

#End Region

#Region " Functions "

    ''' <summary>
    ''' Returns True only when EvlavelConnection is returned and its State is Open; an exception
    ''' while reading it gives False rather than propagating.
    ''' </summary>
    Friend Shared Function OpenDBConnection() As Boolean
        Dim oConn As System.Data.OleDb.OleDbConnection
        If moKHD Is Nothing Then
            moKHD = New KHData()
        End If
        Try
            oConn = moKHD.EvlavelConnection
        Catch ex As Exception
            Return False
        End Try
        If oConn Is Nothing Then OpenDBConnection = False : Exit Function
        If oConn.State <> ConnectionState.Open Then OpenDBConnection = False : Exit Function
        OpenDBConnection = True
    End Function

    Friend Shared Function CloseDBConnection() As Boolean

        Try

            ' With nothing to close this counts as success, so a second call in a row also returns
            ' True.
            If moKHD Is Nothing Then Return True

            moKHD.CloseConnection()
            ' Dropping the instance makes the next OpenDBConnection create a new KHData.
            moKHD = Nothing
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

#Region " Public Read Commands "

    ''' <summary>
    ''' Returns Nothing both when the open fails and when the query fails, so callers cannot tell
    ''' the two apart; the filled table is named "dataset".
    ''' </summary>
    Public Shared Function GetDataSet(ByVal sql As String) As DataSet

        Try

            'Try to open the database
            If OpenDBConnection() = False Then
                Return Nothing
            End If

            'Create the dataset and retrieve the data from the database
            Dim ds As New DataSet
            Dim myCommand As OleDbCommand = New OleDbCommand(sql, moKHD.EvlavelConnection)
            Dim myAdapter As OleDbDataAdapter = New OleDbDataAdapter(myCommand)
            myAdapter.Fill(ds, "dataset")

            'Close the connection to the database
            Return ds

        Catch ex As Exception
            Return Nothing
        Finally
            ' Runs after the Return value is computed, so the data set is already filled when the
            ' connection closes.
            CloseDBConnection()
        End Try

    End Function

    ''' <summary>
    ''' Same as GetDataSet but leaves moKHD and its connection open until a later CloseDBConnection,
    ''' and a failed query throws its error to the caller instead of returning Nothing.
    ''' </summary>
    Public Shared Function GetDataSetStayConnected(ByVal sql As String) As DataSet

        Try

            'Try to open the database
            If OpenDBConnection() = False Then
                Return Nothing
            End If

            'Create the dataset and retrieve the data from the database
            Dim ds As New DataSet
            Dim myCommand As OleDbCommand = New OleDbCommand(sql, moKHD.EvlavelConnection)
            Dim myAdapter As OleDbDataAdapter = New OleDbDataAdapter(myCommand)
            myAdapter.Fill(ds, "dataset")

            'Stay Connected
            Return ds

        Catch ex As Exception
            Throw
        End Try

    End Function


#End Region

#Region " Public Write Commands "

    ''' <summary>
    ''' True means RunSQLCommand returned without an exception; False covers both a failed open and
    ''' a failed command.
    ''' </summary>
    Public Shared Function ExecuteQuery(ByVal sql As String) As Boolean
        Dim fSuccess As Boolean

        Try

            If OpenDBConnection() = True Then
                moKHD.RunSQLCommand(sql)
                fSuccess = True
            Else
                fSuccess = False
            End If

        Catch ex As Exception
            fSuccess = False
        Finally
            CloseDBConnection()
        End Try
        Return fSuccess
    End Function

    ''' <summary>
    ''' Like ExecuteQuery, but the connection stays open afterwards.
    ''' </summary>
    Public Shared Function ExecuteQueryStayConnected(ByVal sql As String) As Boolean
        Dim fSuccess As Boolean

        Try

            If OpenDBConnection() = True Then
                moKHD.RunSQLCommand(sql)
                fSuccess = True
            Else
                fSuccess = False
            End If

        Catch ex As Exception
            fSuccess = False
        Finally
            'Stay Connected
        End Try
        Return fSuccess
    End Function


#End Region

End Class
