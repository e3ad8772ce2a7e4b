Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.Win32.Registry
Imports System.Windows
Imports VelvatixEvlavelIntegration

''' <summary>
''' Holds the iManage connection settings as shared state for the whole application. CheckIManage
''' fills IManageServer, IManageDatabase and IManageMapTo from the IManageCfg row or from the
''' settings dialog. ListIMDocs and GetIMDocument read these values and never set them, so
''' CheckIManage has to run first.
''' </summary>
Public Class IManageHandler
   ''' <summary>
   ''' Instance name passed to WorksiteAdapter.Connect in both ListIMDocs and GetIMDocument. It
   ''' stays empty until CheckIManage loads the IManageInstance column or the user enters it in the
   ''' dialog.
   ''' </summary>
   Public Shared Property IManageServer As String = ""
   Public Shared Property IManageDatabase As String = ""
   ''' <summary>
   ''' Name of the matter field that ListIMDocs passes as the first argument of the GetIMReference
   ''' statement. It is loaded from the MatterField column.
   ''' </summary>
   Public Shared Property IManageMapTo As String = ""
   ''' <summary>
   ''' Runs its steps in a fixed order on one connection that every step shares. It ensures the
   ''' IManage table and the ky_GetDocumentsIM procedure exist, then reads the activation flag and
   ''' exits False when the flag is off. After that it ensures IManageCfg and DAIMList exist and
   ''' loads the stored settings, or asks for them. It returns True only when the connection opened,
   ''' the activation flag is nonzero and every query produced a result row. Every exit path calls
   ''' CloseDBConnection.
   ''' </summary>
   Public Shared Function CheckIManage() As Boolean
      Dim blnError As Boolean
      Dim objOleDB As OleDbConnection = Nothing
      Dim drData As DataRow
      Dim dsData As DataSet = Nothing
      Dim strSQL As String
      Dim blnSQLExists As Boolean
      Dim blnActivate As Boolean
      drData = Nothing
      blnError = False
      blnSQLExists = False
      '
      '   Open a DB Connection
      '
      Try
         ' The later StayConnected calls reuse the connection opened here. If OpenDBConnection
         ' returns False with KHErrorCode still 0, objOleDB stays Nothing and the Is Nothing check
         ' below catches it.
         If DBCode.OpenDBConnection() = True Then
            objOleDB = DBCode.moKHD.EvlavelConnection()
         End If
         If DBCode.moKHD.KHErrorCode <> 0 Then
            blnError = True
         End If
         If blnError = False Then
            If objOleDB Is Nothing Then
               blnError = True
            Else
               If objOleDB.State <> ConnectionState.Open Then
                  blnError = True
               End If
            End If
         End If
      Catch ex As Exception
         blnError = True
      End Try
      If blnError = True Then
         DBCode.CloseDBConnection()
         Return False
      End If
      '
      '   Check if the table exists yet.
      '
      strSQL = ResCode.GetSQLStatement("CheckSQLExistence", "IManage", "U")
      Try
         dsData = DBCode.GetDataSetStayConnected(strSQL)
         ' No result table or no row is treated as a hard failure and returns False. A row with
         ' TOTAL = 0 is different: it leads to the object being created.
         If dsData.Tables.Count = 0 Then
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The table does not exist
            '
            Return False
         End If
         If dsData.Tables(0).Rows.Count = 0 Then
            Try
               dsData.Dispose()
            Catch ex As Exception
               '
            End Try
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The table does not exist
            '
            Return False
         End If
         drData = dsData.Tables(0).Rows(0)
         Try
            ' This is a late-bound comparison. If TOTAL is DBNull or not numeric, the exception is
            ' swallowed and blnSQLExists stays False, so the create statement below runs.
            If drData("TOTAL") > 0 Then
               blnSQLExists = True
            End If
         Catch ex As Exception
            '
         End Try
         '
         drData = Nothing
         Try
            dsData.Dispose()
         Catch ex As Exception
            '
         End Try
         dsData = Nothing
         GC.Collect()
      Catch ex As Exception
         If drData IsNot Nothing Then
            drData = Nothing
         End If
         If dsData IsNot Nothing Then
            Try
               dsData.Dispose()
            Catch ex2 As Exception
               '
            End Try
         End If
         GC.Collect()
         DBCode.CloseDBConnection()
         Return False
      End Try
      ' A newly created IManage table gets activation "0". Trace of a first run: the table is
      ' created, ACTIVE is set to 0, the activation read returns 0, and the method returns False
      ' at the gate below. The later tables are therefore not created until ACTIVE is changed to
      ' nonzero.
      If blnSQLExists = False Then
         strSQL = ResCode.GetSQLStatement("CreateTableIManage")
         DBCode.ExecuteQueryStayConnected(strSQL)
         '
         '   Default the setting to 0
         '
         strSQL = ResCode.GetSQLStatement("SetIManageActivation", "0")
         DBCode.ExecuteQueryStayConnected(strSQL)
         '
      End If
      ' The flag is reset because the procedure check below reuses it.
      blnSQLExists = False
      '
      strSQL = ResCode.GetSQLStatement("CheckSQLExistence", "ky_GetDocumentsIM", "P")
      Try
         dsData = DBCode.GetDataSetStayConnected(strSQL)
         If dsData.Tables.Count = 0 Then
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The table does not exist
            '
            Return False
         End If
         If dsData.Tables(0).Rows.Count = 0 Then
            Try
               dsData.Dispose()
            Catch ex As Exception
               '
            End Try
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The procedure does not exist
            '
            Return False
         End If
         drData = dsData.Tables(0).Rows(0)
         Try
            If drData("TOTAL") > 0 Then
               blnSQLExists = True
            End If
         Catch ex As Exception
            '
         End Try
         '
         drData = Nothing
         Try
            dsData.Dispose()
         Catch ex As Exception
            '
         End Try
         dsData = Nothing
         GC.Collect()
      Catch ex As Exception
         If drData IsNot Nothing Then
            drData = Nothing
         End If
         If dsData IsNot Nothing Then
            Try
               dsData.Dispose()
            Catch ex2 As Exception
               '
            End Try
         End If
         GC.Collect()
         DBCode.CloseDBConnection()
         Return False
      End Try
      ' Only a missing procedure is created. An existing one is left as it is.
      If blnSQLExists = False Then
         strSQL = ResCode.GetSQLStatement("CreateProcedureDocIM")
         DBCode.ExecuteQueryStayConnected(strSQL)
      End If
      '
      '   Check if set to unattended document retrieval
      '
      blnActivate = False
      drData = Nothing
      dsData = Nothing
      ' The activation row gates everything after this point.
      strSQL = ResCode.GetSQLStatement("GetIManageActivation")
      Try
         dsData = DBCode.GetDataSetStayConnected(strSQL)
         If dsData.Tables.Count = 0 Then
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The table does not exist
            '
            Return False
         End If
         If dsData.Tables(0).Rows.Count = 0 Then
            Try
               dsData.Dispose()
            Catch ex As Exception
               '
            End Try
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The table does not exist
            '
            Return False
         End If
         drData = dsData.Tables(0).Rows(0)
         Try
            ' Any nonzero ACTIVE value, such as 1 or -1, activates. A DBNull value throws inside
            ' this Try, which leaves blnActivate False.
            If drData("ACTIVE") <> 0 Then
               blnActivate = True
            End If
         Catch ex As Exception
            '
         End Try
         '
         drData = Nothing
         Try
            dsData.Dispose()
         Catch ex As Exception
            '
         End Try
         dsData = Nothing
         GC.Collect()
      Catch ex As Exception
         If drData IsNot Nothing Then
            drData = Nothing
         End If
         If dsData IsNot Nothing Then
            Try
               dsData.Dispose()
            Catch ex2 As Exception
               '
            End Try
         End If
         GC.Collect()
         DBCode.CloseDBConnection()
         Return False
      End Try
      ' Returning here means IManageCfg and DAIMList are never checked or created while activation
      ' is off.
      If blnActivate = False Then
         '
         '   Exit without joy
         '
         DBCode.CloseDBConnection()
         Return False
      End If
      '
      '   Check if the table IManageCfg exists yet.
      '
      blnSQLExists = False
      strSQL = ResCode.GetSQLStatement("CheckSQLExistence", "IManageCfg", "U")
      Try
         dsData = DBCode.GetDataSetStayConnected(strSQL)
         If dsData.Tables.Count = 0 Then
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The table does not exist
            '
            Return False
         End If
         If dsData.Tables(0).Rows.Count = 0 Then
            Try
               dsData.Dispose()
            Catch ex As Exception
               '
            End Try
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The table does not exist
            '
            Return False
         End If
         drData = dsData.Tables(0).Rows(0)
         Try
            If drData("TOTAL") > 0 Then
               blnSQLExists = True
            End If
         Catch ex As Exception
            '
         End Try
         '
         drData = Nothing
         Try
            dsData.Dispose()
         Catch ex As Exception
            '
         End Try
         dsData = Nothing
         GC.Collect()
      Catch ex As Exception
         If drData IsNot Nothing Then
            drData = Nothing
         End If
         If dsData IsNot Nothing Then
            Try
               dsData.Dispose()
            Catch ex2 As Exception
               '
            End Try
         End If
         GC.Collect()
         DBCode.CloseDBConnection()
         Return False
      End Try
      If blnSQLExists = False Then
         strSQL = ResCode.GetSQLStatement("CreateTableIManageCfg")
         DBCode.ExecuteQueryStayConnected(strSQL)
      End If
      '
      '   Check if the table DAIMList exists yet.
      '
      blnSQLExists = False
      strSQL = ResCode.GetSQLStatement("CheckSQLExistence", "DAIMList", "U")
      Try
         dsData = DBCode.GetDataSetStayConnected(strSQL)
         If dsData.Tables.Count = 0 Then
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The table does not exist
            '
            Return False
         End If
         If dsData.Tables(0).Rows.Count = 0 Then
            Try
               dsData.Dispose()
            Catch ex As Exception
               '
            End Try
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The table does not exist
            '
            Return False
         End If
         drData = dsData.Tables(0).Rows(0)
         Try
            If drData("TOTAL") > 0 Then
               blnSQLExists = True
            End If
         Catch ex As Exception
            '
         End Try
         '
         drData = Nothing
         Try
            dsData.Dispose()
         Catch ex As Exception
            '
         End Try
         dsData = Nothing
         GC.Collect()
      Catch ex As Exception
         If drData IsNot Nothing Then
            drData = Nothing
         End If
         If dsData IsNot Nothing Then
            Try
               dsData.Dispose()
            Catch ex2 As Exception
               '
            End Try
         End If
         GC.Collect()
         DBCode.CloseDBConnection()
         Return False
      End Try
      If blnSQLExists = False Then
         strSQL = ResCode.GetSQLStatement("CreateTableDAIMList")
         DBCode.ExecuteQueryStayConnected(strSQL)
      End If
      blnSQLExists = False
      '
      '   Do we have any IManage data here?
      '
      strSQL = ResCode.GetSQLStatement("GetIManageCfg")
      Try
         dsData = DBCode.GetDataSetStayConnected(strSQL)
         If dsData.Tables.Count = 0 Then
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            '
            '   The table does not exist
            '
            Return False
         End If
         ' An empty configuration is not a failure here. The flag stays False, so the settings
         ' dialog below is shown instead of returning.
         If dsData.Tables(0).Rows.Count = 0 Then
            Try
               dsData.Dispose()
            Catch ex As Exception
               '
            End Try
            dsData = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            blnSQLExists = False
         Else
            drData = dsData.Tables(0).Rows(0)
            '
            '   Set the setting here.
            '
            Try
               ' A DBNull column becomes an empty string through ToString. A missing column
               ' throws, and that path returns False.
               IManageServer = drData("IManageInstance").ToString
               IManageDatabase = drData("IManageDatabase").ToString
               IManageMapTo = drData("MatterField").ToString
               blnSQLExists = True
            Catch ex As Exception
               Try
                  drData = Nothing
               Catch ex2 As Exception
                  '
               End Try
               Try
                  dsData.Dispose()
               Catch ex2 As Exception
                  '
               End Try
               Try
                  dsData = Nothing
               Catch ex2 As Exception
                  '
               End Try
               '
               DBCode.CloseDBConnection()
               Return False
            End Try
         End If
         '
         drData = Nothing
         Try
            dsData.Dispose()
         Catch ex As Exception
            '
         End Try
         dsData = Nothing
         GC.Collect()
      Catch ex As Exception
         If drData IsNot Nothing Then
            drData = Nothing
         End If
         If dsData IsNot Nothing Then
            Try
               dsData.Dispose()
            Catch ex2 As Exception
               '
            End Try
         End If
         GC.Collect()
         DBCode.CloseDBConnection()
         Return False
      End Try
      ' The dialog appears only when no stored configuration row exists. If the user cancels,
      ' nothing is saved and the shared properties keep their previous values, but the method
      ' still goes on to return True.
      If blnSQLExists = False Then
         Dim frmSettings As SetImanage
         frmSettings = New SetImanage
         frmSettings.ShowDialog()
         If frmSettings.Cancelled = False Then
            ' The entered values are saved to IManageCfg and also copied into the shared
            ' properties, so the rest of this session uses them without reading the table again.
            strSQL = ResCode.GetSQLStatement("SetImanageCfg", _
                                             frmSettings.IServer, _
                                             frmSettings.IDatabase, _
                                             frmSettings.IMapField)
            DBCode.ExecuteQueryStayConnected(strSQL)
            IManageServer = frmSettings.IServer
            IManageDatabase = frmSettings.IDatabase
            IManageMapTo = frmSettings.IMapField
         End If
         frmSettings = Nothing
      End If
      DBCode.CloseDBConnection()
      Return True
   End Function
   ''' <summary>
   ''' Rebuilds the DAIMList rows for sHandler from the iManage documents of sMatter, using the
   ''' connection opened earlier in the session. First it maps sMatter to a reference in the form
   ''' client.matter through the IManageMapTo field. It then splits that reference, searches iManage
   ''' by client and matter, and inserts one row per document. It returns False on any lookup,
   ''' connection or search failure, and every exit closes the database connection.
   ''' </summary>
   Public Shared Function ListIMDocs(ByVal sHandler As String, ByVal sMatter As String) As Boolean
      Dim strkhCID As String = ""
      Dim strPart1_EvlavelClientID As String = ""
      Dim strPart2_EvlavelMatterID As String = ""
      Dim strSQL As String = ""
      Dim dsSearch As DataSet = Nothing
      Dim drSearch As DataRow = Nothing
      Dim PWSAdpt As WorksiteAdapter
      ' The list is cleared first so rows from a previous call for the same handler do not remain.
      ' If the clear fails, nothing else runs.
      strSQL = ResCode.GetSQLStatement("ClearDAIMList", sHandler)
      Try
         DBCode.ExecuteQueryStayConnected(strSQL)
      Catch ex As Exception
         Try
            DBCode.CloseDBConnection()
         Catch ex2 As Exception
            '
         End Try
         Return False
      End Try
      ' Only the IMReference column of the first matching row is used.
      strSQL = ResCode.GetSQLStatement("GetIMReference", IManageMapTo, sMatter)
      Try
         dsSearch = DBCode.GetDataSetStayConnected(strSQL)
         If dsSearch.Tables.Count = 0 Then
            dsSearch = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            Return False
         End If
         If dsSearch.Tables(0).Rows.Count = 0 Then
            Try
               dsSearch.Dispose()
            Catch ex As Exception
               '
            End Try
            dsSearch = Nothing
            GC.Collect()
            DBCode.CloseDBConnection()
            Return False
         End If
         drSearch = dsSearch.Tables(0).Rows(0)
         Try
            strkhCID = drSearch("IMReference").ToString
         Catch ex As Exception
            Try
               drSearch = Nothing
            Catch ex2 As Exception
               '
            End Try
            Try
               dsSearch.Dispose()
            Catch ex2 As Exception
               '
            End Try
            Try
               dsSearch = Nothing
            Catch ex2 As Exception
               '
            End Try
            '
            DBCode.CloseDBConnection()
            Return False
         End Try
         '
         drSearch = Nothing
         Try
            dsSearch.Dispose()
         Catch ex As Exception
            '
         End Try
         dsSearch = Nothing
         GC.Collect()
      Catch ex As Exception
         If drSearch IsNot Nothing Then
            drSearch = Nothing
         End If
         If dsSearch IsNot Nothing Then
            Try
               dsSearch.Dispose()
            Catch ex2 As Exception
               '
            End Try
         End If
         GC.Collect()
         DBCode.CloseDBConnection()
         Return False
      End Try
      ' An empty reference has no client or matter to search for, so the method returns False.
      If strkhCID = "" Then DBCode.CloseDBConnection() : Return False
      '
      strPart1_EvlavelClientID = strkhCID
      Try
         strPart1_EvlavelClientID = strkhCID.Substring(0, strkhCID.IndexOf("."))
         strPart2_EvlavelMatterID = strkhCID.Substring(strkhCID.IndexOf(".") + 1)
      Catch ex As Exception
         '
      End Try
      PWSAdpt = Nothing
      Try
         PWSAdpt = New WorksiteAdapter
      Catch ex As Exception
         MsgBox("Error creating Work Site Adapter: " & ex.ToString & " - " & ex.Message)
      End Try
      If PWSAdpt Is Nothing Then
         DBCode.CloseDBConnection()
         Return False
      End If
      Try
         Call PWSAdpt.Connect(IManageServer)
         ' Both result caps are raised to 9999 rows so the search returns up to that many
         ' documents.
         PWSAdpt.MaxRowsForSearch = 9999
         PWSAdpt.MaxRowsNonSearch = 9999
      Catch ex As Exception
         PWSAdpt = Nothing
         MsgBox("Cannot connect to IManage")
         DBCode.CloseDBConnection()
         Return False
      End Try
      Dim SDCAMInput As VelvatixEvlavelIntegration.Domain.SearchDocumentsByClientAndMatterInput
      Try
         SDCAMInput = New VelvatixEvlavelIntegration.Domain.SearchDocumentsByClientAndMatterInput
         SDCAMInput.Database = IManageDatabase
         SDCAMInput.MatterId = strPart2_EvlavelMatterID
         SDCAMInput.ClientId = strPart1_EvlavelClientID
      Catch ex As Exception
         SDCAMInput = Nothing
         Try
            PWSAdpt.Disconnect()
         Catch ex2 As Exception
            '
         End Try
         PWSAdpt = Nothing
         MsgBox("Cannot retrieve documents from IManage")
         DBCode.CloseDBConnection()
         Return False
      End Try
      Dim DocsOfKeyM As VelvatixEvlavelIntegration.Domain.Documents
      Try
         DocsOfKeyM = PWSAdpt.SearchDocumentsByClientAndMatter(SDCAMInput)
      Catch ex As Exception
         SDCAMInput = Nothing
         Try
            PWSAdpt.Disconnect()
         Catch ex2 As Exception
            '
         End Try
         PWSAdpt = Nothing
         MsgBox("Cannot retrieve documents from IManage")
         DBCode.CloseDBConnection()
         Return False
      End Try
      ' The adapter is disconnected before the loop runs, because the loop only works with the
      ' Documents collection already returned.
      SDCAMInput = Nothing
      Try
         PWSAdpt.Disconnect()
      Catch ex As Exception
         '
      End Try
      PWSAdpt = Nothing
      Dim i As Integer
      Dim oDoc As VelvatixEvlavelIntegration.Domain.Document
      Dim strTitle As String
      Dim strShort As String
      Dim strFrom As String
      Dim strTo As String
      Dim strSent As String
      Dim strModified As String
      ' Each document produces one insert. If any step of one document fails, a message box is
      ' shown and the loop continues with the next document, so the list can end up partial while
      ' the method still returns True.
      For i = 0 To DocsOfKeyM.Count - 1
         Try
            oDoc = CType(DocsOfKeyM(i), VelvatixEvlavelIntegration.Domain.Document)
            strTitle = ""
            strFrom = ""
            strTo = ""
            strSent = ""
            strModified = ""
            Try
               strTitle = oDoc.Description.ToString
            Catch ex As Exception
               '
            End Try
            Try
               ' The modified date is formatted as a sortable text string: a four-digit year,
               ' month, day, a space, then 24-hour time. If formatting fails, the value stays "".
               strModified = Format(oDoc.FileModifyDate, "yyyyMMdd HH:mm:ss")
            Catch ex As Exception
               '
            End Try
            Try
               strShort = strTitle
               strFrom = ""
               strTo = ""
               strSent = ""
               ' Only documents of type MIME and class E-Mail get sender and recipient details.
               ' All other documents keep their description as the title and empty From, To and
               ' Sent values.
               If oDoc.TypeId = "MIME" AndAlso oDoc.ClassId = "E-Mail" Then
                  strFrom = oDoc.Custom13.ToString
                  strTo = oDoc.Custom14.ToString
                  Try
                     If String.IsNullOrEmpty(oDoc.Custom15) = False Then
                        ' Custom15 is appended to the recipients with a "; " separator. For
                        ' example, Custom14 "a" and Custom15 "b" give "a; b". When Custom14 is
                        ' empty, the result is just "b".
                        If strTo <> "" Then
                           strTo = strTo & "; "
                        End If
                        strTo = strTo & oDoc.Custom15
                     End If
                  Catch ex As Exception
                     '
                  End Try
                  Try
                     ' If Custom21 has no value or reading it throws, the error is swallowed and
                     ' Sent stays "".
                     strSent = Format(oDoc.Custom21.Value, "yyyyMMdd HH:mm:ss")
                  Catch ex As Exception
                     '
                  End Try
                  If strFrom.Trim = "" Then
                     strFrom = "[undisclosed]"
                  End If
                  If strTo.Trim = "" Then
                     strTo = "[undisclosed]"
                  End If
                  ' For e-mails the title becomes "E-mail from X to Y: ", with blank parties shown
                  ' as "[undisclosed]", and it is cut to 2000 characters. The description is still
                  ' passed separately below. If reading Custom13 or Custom14 throws, the catch
                  ' leaves the title as the description.
                  strShort = "E-mail from " & strFrom.Trim & " to " & strTo.Trim & ": "
                  If strShort.Length > 2000 Then
                     strShort = strShort.Substring(0, 2000)
                  End If
                  strTitle = strShort
               End If
            Catch ex As Exception
               '
            End Try
            '
            strSQL = ResCode.GetSQLStatement("AddToDAIMList", _
                                             sHandler, _
                                             oDoc.Id.ToString, _
                                             strTitle, _
                                             oDoc.Description.ToString, _
                                             oDoc.ClassId, _
                                             oDoc.TypeId, _
                                             strFrom, _
                                             strTo, _
                                             strSent, _
                                             strModified)
            DBCode.ExecuteQueryStayConnected(strSQL)
         Catch ex As Exception
            MsgBox(ex.ToString & " - " & ex.Message)
         End Try
      Next
      '
      DBCode.CloseDBConnection()
      Return True
   End Function
   ''' <summary>
   ''' Copies the latest version of document sIMDocID into sToPath and returns the full path of the
   ''' saved file. It returns "" when the adapter cannot be created or connected, when the input
   ''' cannot be built, or when both copy attempts fail. Unlike ListIMDocs, it does not touch the
   ''' database.
   ''' </summary>
   Public Shared Function GetIMDocument(ByVal sIMDocID As String, ByVal sToPath As String) As String
      GetIMDocument = ""
      Dim PWSAdpt As WorksiteAdapter
      PWSAdpt = Nothing
      Try
         PWSAdpt = New WorksiteAdapter
      Catch ex As Exception
         MsgBox("Error creating Work Site Adapter: " & ex.ToString & " - " & ex.Message)
         Return ""
      End Try
      If PWSAdpt Is Nothing Then
         Return ""
      End If
      Try
         Call PWSAdpt.Connect(IManageServer)
      Catch ex As Exception
         PWSAdpt = Nothing
         MsgBox("Cannot connect to IManage")
         Return ""
      End Try
      Dim DownInput As VelvatixEvlavelIntegration.Domain.GetCopyInput
      Try
         DownInput = New VelvatixEvlavelIntegration.Domain.GetCopyInput
      Catch ex As Exception
         Call PWSAdpt.Disconnect()
         PWSAdpt = Nothing
         MsgBox("Cannot create Document Input Arguments")
         Return ""
      End Try
      Try
         DownInput.DocumentId = sIMDocID
         ' Requesting the latest version means the copy ignores older versions of the document.
         DownInput.LatestVersion = True
         DownInput.Path = sToPath
      Catch ex As Exception
         DownInput = Nothing
         Call PWSAdpt.Disconnect()
         PWSAdpt = Nothing
         MsgBox("Cannot create Document Input Arguments")
         Return ""
      End Try
      Try
         ' If the first copy fails, one retry goes into a new subfolder of sToPath. The subfolder
         ' is named with a GUID with its hyphens removed, which gives 32 hex characters, and is
         ' created if it does not exist. If the retry also fails, the subfolder is deleted without
         ' recursion, and the return value stays "".
         GetIMDocument = PWSAdpt.GetCopy(DownInput).FilePath
      Catch ex As Exception
         Try
            sToPath = sToPath & "\" & System.Guid.NewGuid.ToString.Replace("-", "")
            If IO.Directory.Exists(sToPath) = False Then
               IO.Directory.CreateDirectory(sToPath)
            End If
            DownInput.Path = sToPath
            GetIMDocument = PWSAdpt.GetCopy(DownInput).FilePath
         Catch ex2 As Exception
            Try
               IO.Directory.Delete(sToPath)
            Catch ex3 As Exception
               '
            End Try
         End Try
      End Try
      ' Reached whether the copy succeeded or not, so the adapter is always disconnected once the
      ' connection succeeded and the input was built.
      DownInput = Nothing
      Try
         Call PWSAdpt.Disconnect()
      Catch ex As Exception
         '
      End Try
      PWSAdpt = Nothing
   End Function
End Class
