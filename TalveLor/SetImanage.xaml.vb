Imports System.Windows
Imports VelvatixEvlavelIntegration

Public Class SetImanage

    ''' <summary>
    ''' Tick count of the previous left press on either the header or its label; both handlers read
    ''' and write it, so a press on the label followed quickly by one on the header still pairs up
    ''' as a double click.
    ''' </summary>
    Private mnLastHeaderLeftButtonDown As Long
    ''' <summary>
    ''' Cleared at the start of every header or label press and set only when that press completes a
    ''' double click.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean

    Private _Cancelled As Boolean
    ''' <summary>
    ''' True after the Cancel or close button, and set False only when OK passes the adapter search
    ''' and the map-field query; the caller reads it once the window has closed.
    ''' </summary>
    Public Property Cancelled() As Boolean
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Private _IServer As String
    Public Property IServer() As String
        Get
            Return _IServer
        End Get
        Set(ByVal value As String)
            _IServer = value
        End Set
    End Property

    Private _IDatabase As String
    Public Property IDatabase() As String
        Get
            Return _IDatabase
        End Get
        Set(ByVal value As String)
            _IDatabase = value
        End Set
    End Property

    Private _IMapField As String
    Public Property IMapField() As String
        Get
            Return _IMapField
        End Get
        Set(ByVal value As String)
            _IMapField = value
        End Set
    End Property

    ''' <summary>
    ''' A left press on the header either starts a window drag or, when it follows the previous
    ''' press within the threshold, counts as a double click that sets the flag instead of dragging.
    ''' </summary>
    Private Sub FormHeader_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormHeader.MouseDown
        gbHeaderDoubleClicked = False
        If e.LeftButton = Input.MouseButtonState.Pressed Then  'register click
            Dim lnTimeNow As Long
            Dim lbLeftButtonDoubleClick As Boolean

            ' Ticks are 100-nanosecond units; for example, presses at 10000000 and 11500000 differ
            ' by 1500000, which is under the threshold, so the second one is a double click.
            lnTimeNow = Now.Ticks
            ' If the clock now reads earlier than the stored press, as after a system time change,
            ' the stored value is reset and the press is ignored, so a negative difference never
            ' counts as a double click.
            If lnTimeNow < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnTimeNow
                Exit Sub
            ElseIf lnTimeNow - mnLastHeaderLeftButtonDown < 2000000 Then 'second press within 200 ms: double click
                lbLeftButtonDoubleClick = True
            End If
            ' Stored on both paths, so each press becomes the reference for the next one.
            mnLastHeaderLeftButtonDown = lnTimeNow
            If Not lbLeftButtonDoubleClick Then
                DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same logic as the header handler, sharing the same two fields.
    ''' </summary>
    Private Sub lblHeader_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lblHeader.MouseDown
        gbHeaderDoubleClicked = False
        If e.LeftButton = Input.MouseButtonState.Pressed Then  'register click
            Dim lnTimeNow As Long
            Dim lbLeftButtonDoubleClick As Boolean

            lnTimeNow = Now.Ticks
            If lnTimeNow < mnLastHeaderLeftButtonDown Then
                mnLastHeaderLeftButtonDown = lnTimeNow
                Exit Sub
            ElseIf lnTimeNow - mnLastHeaderLeftButtonDown < 2000000 Then 'second press within 200 ms: double click
                lbLeftButtonDoubleClick = True
            End If
            mnLastHeaderLeftButtonDown = lnTimeNow
            If Not lbLeftButtonDoubleClick Then
                DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The corner area always drags and does no double click tracking.
    ''' </summary>
    Private Sub FormTopLeft_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then DragMove()
    End Sub

    ''' <summary>
    ''' The close button runs the cancel hook and then closes the window.
    ''' </summary>
    Private Sub xButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles xButton.Click
        Cancelled = True
        HandleCancel()
        Me.Close()
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        AfterLoad()
    End Sub

    Private Sub HandleCancel()

    End Sub
    Private Sub HandleAccepted()

    End Sub
    Private Sub AfterLoad()

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me
    End Sub

    ''' <summary>
    ''' Checks run in order: create the adapter and connect to the server text, search the database
    ''' text, then query the map-to field; any failure shows a message and returns with the window
    ''' left open.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim oResults As Domain.Documents
        Dim oDS As DataSet
        Dim oWSA As VelvatixEvlavelIntegration.WorksiteAdapter = Nothing
        Dim oIsearchInput As VelvatixEvlavelIntegration.Domain.SearchDocumentsByClientAndMatterInput
        Dim lsSQL As String

        Try
            oWSA = New VelvatixEvlavelIntegration.WorksiteAdapter() 'method could be different if 2022, 2021
        Catch ex As Exception
            MsgBox("Error creating Work Site Adapter: " & ex.ToString & " - " & ex.Message)
            Exit Sub
        End Try
        If oWSA Is Nothing Then Exit Sub
        Try
            oWSA.Connect(Me.txtIServer.Text)
        Catch ex As Exception
            oWSA = Nothing
            MsgBox("Cannot connect to IManage")
            Exit Sub
        End Try
        Try
            oIsearchInput = New VelvatixEvlavelIntegration.Domain.SearchDocumentsByClientAndMatterInput() 'method could be different if 2022, 2021
            oIsearchInput.Database = Me.txtIDatabase.Text
            ' Client and matter ids of "0" make the search a probe: success depends only on the
            ' call not throwing, and the returned documents are not examined.
            oIsearchInput.MatterId = "0"
            oIsearchInput.ClientId = "0"
        Catch ex As Exception
            oIsearchInput = Nothing
            Try
                oWSA.Disconnect()
            Catch ex2 As Exception

            End Try
            oWSA = Nothing
            MsgBox("Cannot check IManage database")
            Exit Sub
        End Try
        Try
            oResults = oWSA.SearchDocumentsByClientAndMatter(oIsearchInput)
        Catch ex As Exception
            oIsearchInput = Nothing
            Try
                oWSA.Disconnect()
            Catch ex2 As Exception

            End Try
            oWSA = Nothing
            MsgBox("Cannot connect to IManage. Please check the IManage database")
            Exit Sub
        End Try
        oIsearchInput = Nothing

        ' Disconnect errors are swallowed because the search has already finished by this point.
        Try
            oWSA.Disconnect()
        Catch ex As Exception

        End Try
        oWSA = Nothing

        ' The SQL comes from the CheckMapField statement template, filled with the Map To text.
        lsSQL = ResCode.GetSQLStatement("CheckMapField", Me.txtIMapTo.Text)
        oDS = Nothing
        Try
            oDS = DBCode.GetDataSetStayConnected(lsSQL)
            ' The result only needs at least one table, so a table with zero rows still passes.
            If oDS.Tables.Count = 0 Then
                oDS = Nothing
                System.GC.Collect()
                MsgBox("Map To Field not found in Evlavel")
                Exit Sub
            Else
                Try
                    oDS.Dispose()
                Catch ex As Exception

                End Try
                oDS = Nothing
                System.GC.Collect()
            End If
        Catch ex As Exception
            ' oDS is still Nothing if the query call itself threw, hence the check before
            ' disposing.
            If (Not oDS Is Nothing) Then
                Try
                    oDS.Dispose()
                Catch ex2 As Exception

                End Try
            End If
            System.GC.Collect()
            MsgBox("Map To Field not found in Evlavel")
            Exit Sub
        End Try
        ' Reached only after every check succeeds, so the caller sees the dialog as accepted.
        Me.Cancelled = False
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Cancelled = True
        Me.Close()
    End Sub

End Class
