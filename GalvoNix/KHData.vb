Imports System.Data.OleDb
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>
''' Wraps everything the program needs from its local configuration and its database. The
''' constructor finds console.ini and then sam.ini, reads the server and database from sam.ini, and
''' builds an OLE DB connection string. Every database method goes through EvlavelConnection, so all
''' calls share one cached connection in moConn. Failures are reported through KHErrorCode, KHError
''' and ExceptionList rather than by throwing, except in ExecuteReader.
''' </summary>
Public Class KHData
    Implements IDisposable

  ''' <summary>
  ''' Chooses how GetINIValue and SetINIValue resolve their IniFile argument. ExePath means the
  ''' folder holding sam.ini, ConsolePath means the folder holding console.ini, and AbsolutePath
  ''' uses the argument unchanged.
  ''' </summary>
  Public Enum INIFileLocations
    ExePath = 0
    ConsolePath = 1
    AbsolutePath = 2
  End Enum

  ''' <summary>
  ''' Values stored in mnErrorCode and returned by KHErrorCode. Zero means no error; -1 appears only
  ''' briefly inside SetKHError.
  ''' </summary>
  Private Enum KHErrorCodes
    NoSamOnExePath = 1
    NoSamOnConsoleExePath = 2
    NoConsole = 3
    NoConnectionInfo = 4
    UnableToBuildConnectionString = 5
    ConnectionFailure = 6
    DataError = 7
    CommandFailure = 8
  End Enum

  ''' <summary>
  ''' Full path of the console.ini located by EvlavelConsole, or empty when none was found.
  ''' CurrentLogon, GetConsoleValue, SetConsoleValue and the ConsolePath INI lookups read it.
  ''' </summary>
  Private msEvlavelConsole As String
  ''' <summary>
  ''' Folder, not file, in which sam.ini was found by EvlavelExePath; it may lack a trailing
  ''' backslash.
  ''' </summary>
  Private msExePath As String
  ''' <summary>
  ''' Full path of sam.ini. The constructor sets it only after confirming the file exists, so a
  ''' non-empty value names a file that existed at construction.
  ''' </summary>
  Private msEvlavelSAMIni As String
  ''' <summary>
  ''' Server, database and document naming method are read once from sam.ini by the constructor;
  ''' GetEvlavelConnectionString puts the first two into the connection string.
  ''' </summary>
  Private msEvlavelServer As String
  Private msEvlavelDatabase As String
  Private msDocumentNamingMethod As String
  ''' <summary>
  ''' Built by GetEvlavelConnectionString and later rewritten by ApplicationName; EvlavelConnection
  ''' opens nothing while it is empty.
  ''' </summary>
  Private msConnectionString As String
  ''' <summary>
  ''' Provider name chosen by GetEvlavelConnectionString, returned by EvlavelProvider.
  ''' </summary>
  Private msProvider As String
  Private msActiveLogon As String  'WR#935 - 12/06/2012 - CURRENT LANHANDLER CODE

  Public Property CurrentHandlerCode As String
  ''' <summary>
  ''' Text describing the last failure or the step in progress; exception text is often appended to
  ''' it.
  ''' </summary>
  Private msError As String
  ''' <summary>
  ''' Zero when the last operation succeeded, otherwise a KHErrorCodes value.
  ''' </summary>
  Private mnErrorCode As Integer
  ''' <summary>
  ''' The one connection shared by every database method. EvlavelConnection reuses it while it is
  ''' open and replaces it when it is not.
  ''' </summary>
  Private moConn As OleDbConnection
  ''' <summary>
  ''' Result table of the last GetSQLTable call; the ReadFirst, ReadNext and RowItemString cursor
  ''' walks it. It is disposed and set to Nothing when the cursor runs past the last row.
  ''' </summary>
  Private moTable As DataTable
  ''' <summary>
  ''' Row the cursor currently points at, or Nothing before the first row and after the end.
  ''' </summary>
  Private moRow As DataRow
  ''' <summary>
  ''' Zero-based index of moRow inside moTable.
  ''' </summary>
  Private mnTableRowIndex As Integer

  ''' <summary>
  ''' Exceptions from EvlavelConnection gathered since the last ClearKHError, which replaces the
  ''' list with a new empty one.
  ''' </summary>
  Private moExceptionList As List(Of Exception)

  ''' <summary>
  ''' Written to the fallback text log by LogError.
  ''' </summary>
  Private intUserId As Integer

  ''' <summary>
  ''' ANSI Win32 INI reader. The VB string passed as lpReturnedString acts as the buffer, so callers
  ''' pre-size it with Space(256). The return value is the count of characters copied, without the
  ''' terminating null. Values longer than the buffer are cut to nSize - 1 characters.
  ''' </summary>
  Private Declare Function GetPrivateProfileString _
      Lib "kernel32" Alias _
      "GetPrivateProfileStringA" _
      (ByVal lpSectionName As String, _
      ByVal lpKeyName As String, _
      ByVal lpDefault As String, _
      ByVal lpReturnedString As String, _
      ByVal nSize As Integer, _
      ByVal lpFileName As String) As Integer
  ''' <summary>
  ''' ANSI Win32 INI writer; it returns False when the write fails.
  ''' </summary>
  Private Declare Function WritePrivateProfileString _
      Lib "kernel32" Alias _
      "WritePrivateProfileStringA" _
      (ByVal sSection As String, _
      ByVal sKeyName As String, _
      ByVal lpString As String, _
      ByVal lpFileName As String) As Boolean


  ''' <summary>
  ''' Sets the Application Name keyword of the connection string, replacing any earlier one, so the
  ''' server sees the new name on the next connection.
  ''' </summary>
  Public Sub ApplicationName(sName As String)
    ' Closing first leaves moConn as Nothing, so the next EvlavelConnection opens a connection
    ' with the rewritten string instead of reusing the old one.
    CloseConnection()
    If String.IsNullOrEmpty(msConnectionString) Then msConnectionString = ""
    ' An empty string is rebuilt from the stored server and database before the name is added.
    If msConnectionString = "" Then Call GetEvlavelConnectionString()

    Dim nPos As Integer
    Dim sConStr As String
    Try
      ' For "Provider=P;Server=S;Application Name=Old;", nPos points at the semicolon before
      ' "Application Name". Substring(0, nPos + 1) keeps "Provider=P;Server=S;", so the old name
      ' is dropped.
      nPos = msConnectionString.LastIndexOf(";Application Name=")
      ' A position of 0 or -1 means there is no earlier ";Application Name=" to strip, so the
      ' whole string is kept.
      If nPos > 0 Then
        sConStr = msConnectionString.Substring(0, nPos + 1)
      Else
        sConStr = msConnectionString
      End If
    Catch ex As Exception
      sConStr = msConnectionString
    End Try
    ' The result always ends with "Application Name=<sName>;", which lets a later call find and
    ' replace it again.
    sConStr = sConStr & "Application Name=" & sName & ";"
    msConnectionString = sConStr
  End Sub



  ''' <summary>
  ''' Returns zero after a successful operation, otherwise the KHErrorCodes value of the last
  ''' failure or step in progress.
  ''' </summary>
  Public Function KHErrorCode() As Integer
    Return mnErrorCode
  End Function


  ''' <summary>
  ''' Never returns Nothing; an unset message comes back as an empty string.
  ''' </summary>
  Public Function KHError() As String
    If String.IsNullOrEmpty(msError) Then Return ""
    Return msError
  End Function


  ''' <summary>
  ''' Resets the code, the message and the exception list together. It also creates the list, so it
  ''' must run before anything calls moExceptionList.Add.
  ''' </summary>
  Private Sub ClearKHError()
    moExceptionList = New List(Of Exception)
    mnErrorCode = 0
    msError = ""
  End Sub
  ''' <summary>
  ''' Records an error code and message. Many methods call it before a risky step, so an early
  ''' return or exception leaves the description of that step behind, and they clear it once the
  ''' step succeeds.
  ''' </summary>
  Private Sub SetKHError(nCode As KHErrorCodes, sDesc As String)
    ' The code is set to -1 with a fallback message first, so an exception inside the Try still
    ' leaves a non-zero code.
    mnErrorCode = -1
    msError = "Cannot set error information"

    Try
      If String.IsNullOrEmpty(sDesc) Then
        msError = ""
      Else
        msError = sDesc
      End If
      mnErrorCode = nCode
    Catch ex As Exception
      '//Do nothing
    End Try
  End Sub


  ''' <summary>
  ''' True only when a shared connection exists and reports Open; a broken or closed one gives
  ''' False.
  ''' </summary>
  Public Function ConnectionIsOpen() As Boolean
    If moConn Is Nothing Then Return False
    If moConn.State = ConnectionState.Open Then Return True
    Return False
  End Function

  ''' <summary>
  ''' Unlike the getters below, this one leaves the error state untouched.
  ''' </summary>
  Public Function EvlavelProvider() As String
    If String.IsNullOrEmpty(msProvider) Then Return ""
    Return msProvider
  End Function
  ''' <summary>
  ''' Reading this also clears the error code, message and exception list, so read KHError before
  ''' calling it.
  ''' </summary>
  Public Function EvlavelServer() As String
    Call ClearKHError()
    If String.IsNullOrEmpty(msEvlavelServer) Then Return ""
    Return msEvlavelServer
  End Function
  Public Function EvlavelDatabase() As String
    Call ClearKHError()
    If String.IsNullOrEmpty(msEvlavelDatabase) Then Return ""
    Return msEvlavelDatabase
  End Function
  Public Function DocumentNamingMethod() As String
    Call ClearKHError()
    If String.IsNullOrEmpty(msDocumentNamingMethod) Then Return ""
    Return msDocumentNamingMethod
  End Function


  'WR#935 - 12/06/2012 - Adding New Code for Current Handler Code
  Public Property ActiveLogon As String
    Get
      Return msActiveLogon
    End Get
    Set(ByVal value As String)
      msActiveLogon = value
    End Set
  End Property

  ''' <summary>
  ''' Reads CurrentLogon from the [console] section of console.ini on each call, without caching; it
  ''' returns an empty string when console.ini is unknown or the key is missing.
  ''' </summary>
  Public Function CurrentLogon() As String
    If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""

    ' 256 spaces form the buffer that GetPrivateProfileString fills in place.
    Dim sValue As String = Space(256)
    Dim nSize As Integer = 256
    Dim nReturn As Integer = 0
    nReturn = GetPrivateProfileString("console", "CurrentLogon", "", sValue, nSize, msEvlavelConsole)
    ' The buffer still ends in padding, so only the count returned by the API is kept; for a value
    ' "ABC" nReturn is 3 and Left gives "ABC".
    sValue = Left(sValue, nReturn)
    If String.IsNullOrEmpty(sValue) Then sValue = ""

    Return sValue
  End Function

  ''' <summary>
  ''' Finds the folder holding sam.ini. It first tries the application's startup folder, then the
  ''' folder named by the ExePath key in console.ini. The result is returned without a trailing
  ''' backslash added.
  ''' </summary>
  Public Function EvlavelExePath() As String
    '//Bug 4336 - use console to find the path to the evlavel folder
    Call ClearKHError()
    Dim sValue As String
    Dim sPath As String
    Dim sModPath As String
    ' A folder found earlier is returned at once, without checking the disk again.
    If String.IsNullOrEmpty(msExePath) Then sValue = "" Else sValue = msExePath
    If sValue <> "" Then Return sValue
    ' The error is set before searching and cleared at the end only if a folder was found, so a
    ' failure leaves the code of the last location tried.
    Call SetKHError(KHErrorCodes.NoSamOnExePath, "Failed to retrieve sam.ini from Exe Path")
    sValue = ""

    '//Test if we can get it from the Exe startup path
    If sValue = "" Then
      Try
        sPath = Application.StartupPath
        If String.IsNullOrEmpty(sPath) Then sPath = ""
        If sPath <> "" Then
          sModPath = sPath
          ' A separator is added only for the existence test, so "C:\App" is checked as
          ' "C:\App\sam.ini" while sValue keeps "C:\App".
          If Right(sModPath, 1) <> "\" Then sModPath = sModPath + "\"
          If System.IO.File.Exists(sModPath + "sam.ini") = True Then
            sValue = sPath
          End If
        End If
      Catch ex As Exception
        ' Exceptions are appended to the message, not rethrown, and the search goes on to the
        ' console.ini fallback.
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
      End Try
    End If

    '//If the Exe Path was not available, then try to get it from the console
    If sValue = "" Then
      ' Second attempt; a failure here replaces the error code with NoSamOnConsoleExePath.
      Call SetKHError(KHErrorCodes.NoSamOnConsoleExePath, "Failed to retrieve sam.ini from Console Exe Path")

      Try
        ' console.ini is located on demand if the constructor has not cached it yet.
        If String.IsNullOrEmpty(msEvlavelConsole) Then msEvlavelConsole = EvlavelConsole()
        If String.IsNullOrEmpty(msEvlavelConsole) = False Then
          sPath = Space(256)
          Dim nSize As Integer = 256
          Dim nReturn As Integer = 0
          ' Reads [console] ExePath from console.ini; the folder named there counts only if it
          ' really contains sam.ini.
          nReturn = GetPrivateProfileString("console", "ExePath", "", sPath, nSize, msEvlavelConsole)
          sPath = Left(sPath, nReturn)
          If String.IsNullOrEmpty(sPath) Then sPath = ""

          If sPath <> "" Then
            sModPath = sPath
            If Right(sModPath, 1) <> "\" Then sModPath = sModPath + "\"
            If System.IO.File.Exists(sModPath + "sam.ini") = True Then
              sValue = sPath
            End If
          End If
        End If
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
      End Try

    End If

    ' Success clears the earlier NoSam errors so that callers see code 0.
    If sValue <> "" Then Call ClearKHError()
    Return sValue
  End Function

  ''' <summary>
  ''' Searches a fixed list of folders for the first console.ini and returns its full path, or an
  ''' empty string. The order is: LocalAppData\VirtualStore\Windows, UserProfile\Windows, the
  ''' Windows folder, AppData\Evlavel, and LocalAppData\Microsoft\Windows. The first two are also
  ''' searched recursively.
  ''' </summary>
  Public Function EvlavelConsole() As String
    Call ClearKHError()
    Dim sPath As String
    Dim sLocalAppDataPath As String
    Dim sFolder As String = ""
    Dim aFiles As String()
    Dim sValue As String

    If String.IsNullOrEmpty(msEvlavelConsole) Then
      sValue = ""
    Else
      sValue = msEvlavelConsole
    End If


    ' A cached path ends the search; the file is not checked again.
    If sValue <> "" Then Return sValue
    '//If error occurs, default to...
    Call SetKHError(KHErrorCodes.NoConsole, "Error locating Local App Data")

    'AppData\Local
    Try
      ' Any exception while resolving a special folder ends the whole search with an empty result;
      ' later folders are not tried.
      sLocalAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
    Catch ex As Exception
      msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
      Return ""
    End Try

    ' GetFolderPath gives an empty string for a folder that does not exist, so sFolder stays empty
    ' and Directory.Exists below is False.
    sFolder = sLocalAppDataPath
    If sFolder <> "" Then
      If Right(sFolder, 1) <> "\" Then sFolder = sFolder + "\"
      sFolder = sFolder + "VirtualStore\Windows"
    End If

    ' Each step sets its own message first, so an exception leaves the name of the step that
    ' failed in KHError.
    Call SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data")
    Try
      If System.IO.Directory.Exists(sFolder) = True Then

        '//Search the folder for a console.ini
        aFiles = System.IO.Directory.GetFiles(sFolder, "console.ini", System.IO.SearchOption.TopDirectoryOnly)

        ' The recursive search runs only when the top level has no console.ini. An exception from
        ' any subfolder, such as access denied, ends the whole search with an empty result.
        If aFiles.Count = 0 Then
          aFiles = System.IO.Directory.GetFiles(sFolder, "console.ini", System.IO.SearchOption.AllDirectories)
        End If

        If aFiles.Count > 0 Then
          ' When several files match, only the first one returned is used.
          sValue = aFiles(0)
        End If
      End If
    Catch ex As Exception
      msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
      Return ""
    End Try

    'UserProfile
    '//If the console.ini has not been located, then look in the other folders
    If sValue = "" Then
      ' Second location: the Windows subfolder of the user profile, searched the same two ways.
      Call SetKHError(KHErrorCodes.NoConsole, "Error locating UserProfile folder")
      Try
        sPath = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
        Return ""
      End Try

      sFolder = sPath
      If sFolder <> "" Then
        If Right(sFolder, 1) <> "\" Then sFolder = sFolder + "\"
        sFolder = sFolder + "Windows"
      End If

      Call SetKHError(KHErrorCodes.NoConsole, "Error searching UserProfile folder")
      Try
        If System.IO.Directory.Exists(sFolder) = True Then

          '//Search the folder for a console.ini
          aFiles = System.IO.Directory.GetFiles(sFolder, "console.ini", System.IO.SearchOption.TopDirectoryOnly)

          If aFiles.Count = 0 Then
            aFiles = System.IO.Directory.GetFiles(sFolder, "console.ini", System.IO.SearchOption.AllDirectories)
          End If

          If aFiles.Count > 0 Then
            sValue = aFiles(0)
          End If
        End If
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
        Return ""
      End Try

    End If

    'Windows Folder
    If sValue = "" Then
      ' Third location: the Windows folder itself, searched at its top level only, with no
      ' subfolder appended.
      Call SetKHError(KHErrorCodes.NoConsole, "Error locating Windows folder")
      Try
        sPath = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
        Return ""
      End Try


      sFolder = sPath
      Call SetKHError(KHErrorCodes.NoConsole, "Error searching Windows folder")
      Try
        If System.IO.Directory.Exists(sFolder) = True Then

          '//Search the folder for a console.ini
          aFiles = System.IO.Directory.GetFiles(sFolder, "console.ini", System.IO.SearchOption.TopDirectoryOnly)

          If aFiles.Count > 0 Then
            sValue = aFiles(0)
          End If
        End If
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
        Return ""
      End Try

    End If

    'ApplicationData
    If sValue = "" Then
      ' Fourth location: the Evlavel subfolder of roaming AppData, top level only.
      Call SetKHError(KHErrorCodes.NoConsole, "Error locating AppData roaming folder")
      Try
        sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
        Return ""
      End Try

      sFolder = sPath
      If sFolder <> "" Then
        If Right(sFolder, 1) <> "\" Then sFolder = sFolder + "\"
        sFolder = sFolder + "Evlavel"
      End If

      Call SetKHError(KHErrorCodes.NoConsole, "Error searching AppData roaming folder")
      Try
        If System.IO.Directory.Exists(sFolder) = True Then

          '//Search the folder for a console.ini
          aFiles = System.IO.Directory.GetFiles(sFolder, "console.ini", System.IO.SearchOption.TopDirectoryOnly)

          If aFiles.Count > 0 Then
            sValue = aFiles(0)
          End If
        End If
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
        Return ""
      End Try
    End If

    ' Last location reuses the LocalAppData path from the first step and adds Microsoft\Windows;
    ' it is searched at top level only.
    If sValue = "" Then
      sFolder = sLocalAppDataPath
      If sFolder <> "" Then
        If Right(sFolder, 1) <> "\" Then sFolder = sFolder + "\"
        sFolder = sFolder + "Microsoft\Windows"
      End If

      Call SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data ""Microsoft\Windows"" folder")
      Try
        If System.IO.Directory.Exists(sFolder) = True Then

          '//Search the folder for a console.ini
          aFiles = System.IO.Directory.GetFiles(sFolder, "console.ini", System.IO.SearchOption.TopDirectoryOnly)

          If aFiles.Count > 0 Then
            sValue = aFiles(0)
          End If
        End If
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
        Return ""
      End Try

    End If

    ' After a full search with no match, NoConsole is left with a message saying no exception
    ' occurred.
    If sValue = "" Then
      Call SetKHError(KHErrorCodes.NoConsole, "No console found on system. No other errors.")
    Else
      ClearKHError()
    End If
    Return sValue

  End Function


  ''' <summary>
  ''' Resolves console.ini, sam.ini and the connection settings in that order. Each stage depends on
  ''' the one before, and the constructor stops at the first failure, leaving the later fields empty
  ''' and the error state set for KHErrorCode and KHError.
  ''' </summary>
  Public Sub New()
    Dim nReturn As Integer
    Dim nSize As Integer
    CurrentHandlerCode = ""

    ' Creates the exception list before any step can add to it.
    Call ClearKHError()

    ' The property-style call runs the EvlavelConsole search, which succeeds only if it returns a
    ' path.
    msEvlavelConsole = Me.EvlavelConsole
    ' EvlavelConsole leaves NoConsole set when it finds nothing, so construction stops here
    ' without a sam.ini path or connection string.
    If mnErrorCode <> 0 Then Exit Sub
    If String.IsNullOrEmpty(msEvlavelConsole) Then msEvlavelConsole = "" : mnErrorCode = KHErrorCodes.NoConsole : msError = "Cannot locate Console"

    '//Find SAM.ini
    msExePath = Me.EvlavelExePath()
    ' If sam.ini could not be found, the NoSam error is left for the caller and no connection
    ' string is built.
    If mnErrorCode <> 0 Then Exit Sub

    If String.IsNullOrEmpty(msExePath) Then msExePath = ""
    If msExePath = "" Then
      msEvlavelSAMIni = ""
    Else
      ' Turns the folder into the full file path, adding a backslash only when missing: "C:\App"
      ' becomes "C:\App\sam.ini".
      msEvlavelSAMIni = msExePath
      If Right(msEvlavelSAMIni, 1) <> "\" Then
        msEvlavelSAMIni = msEvlavelSAMIni + "\"
      End If
      msEvlavelSAMIni = msEvlavelSAMIni + "sam.ini"
      ' The path is kept only if the file exists, which GetSAMValue, SetSAMValue and the ExePath
      ' INI lookups rely on.
      If System.IO.File.Exists(msEvlavelSAMIni) = False Then
        msEvlavelSAMIni = ""
      End If
    End If

    ' Without sam.ini the connection fields stay empty and no connection string is built, so every
    ' database method later returns its no-connection result.
    If msEvlavelSAMIni = "" Then
      msEvlavelServer = ""
      msEvlavelDatabase = ""
      msDocumentNamingMethod = ""
    Else
      ' NoConnectionInfo stays set if either read below fails or returns nothing.
      Call SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Server")
      Try
        msEvlavelServer = Space(256)
        nSize = 256
        ' Reads the server name from the [database] section, key server.
        nReturn = GetPrivateProfileString("database", "server", "", msEvlavelServer, nSize, msEvlavelSAMIni)
        msEvlavelServer = Left(msEvlavelServer, nReturn)
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
        msEvlavelServer = ""
        Exit Sub
      End Try
      ' A missing or empty server key stops construction, with NoConnectionInfo still set and no
      ' connection string built.
      If msEvlavelServer = "" Then msError = msError & "Read was not successful. No error returned." : Exit Sub

      Call SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Database")
      Try
        msEvlavelDatabase = Space(256)
        nSize = 256
        nReturn = GetPrivateProfileString("database", "database", "", msEvlavelDatabase, nSize, msEvlavelSAMIni)
        msEvlavelDatabase = Left(msEvlavelDatabase, nReturn)
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
        msEvlavelDatabase = ""
        Exit Sub
      End Try
      ' The database key is required in the same way as the server key.
      If msEvlavelDatabase = "" Then msError = msError & "Read was not successful. No error returned." : Exit Sub

      Call SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Document Naming Method")
      Try
        nSize = 256
        msDocumentNamingMethod = Space(256)
        ' documentnamingmethod comes from the [case] section; unlike server and database, an empty
        ' value here does not stop construction.
        nReturn = GetPrivateProfileString("case", "documentnamingmethod", "", msDocumentNamingMethod, nSize, msEvlavelSAMIni)
        msDocumentNamingMethod = Left(msDocumentNamingMethod, nReturn)
      Catch ex As Exception
        msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message
        msDocumentNamingMethod = ""
        Exit Sub
      End Try

      '//Build connection string
      If String.IsNullOrEmpty(msEvlavelServer) Then msEvlavelServer = ""
      If String.IsNullOrEmpty(msEvlavelDatabase) Then msEvlavelDatabase = ""
      If String.IsNullOrEmpty(msDocumentNamingMethod) Then msDocumentNamingMethod = ""
      ' The error state is cleared only when a provider was found; otherwise
      ' UnableToBuildConnectionString stays set.
      If GetEvlavelConnectionString() Then Call ClearKHError()
    End If

  End Sub


  ''' <summary>
  ''' Picks the first OLE DB provider whose ProgID key exists under HKEY_CLASSES_ROOT, checking the
  ''' newest name first, and builds msConnectionString and msProvider from it. It returns False and
  ''' sets UnableToBuildConnectionString when no candidate is registered.
  ''' </summary>
  Private Function GetEvlavelConnectionString() As Boolean

    '20120716 BUG 6651: SQL Server 2012 Support.  Add 2 classID queries
    Dim regKey As RegistryKey = Nothing
    Try
      ' OpenSubKey returns Nothing for a missing key; the catch also turns permission or other
      ' registry errors into "not found", so the next candidate is tried.
      regKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI12", RegistryKeyPermissionCheck.ReadSubTree)
    Catch ex As Exception
      regKey = Nothing
    End Try
    ' The key is only probed for existence, so it is closed straight away.
    If regKey IsNot Nothing Then
      regKey.Close()
      ClearKHError()
      msConnectionString = "Provider=SQLNCLI12;Server=" + msEvlavelServer + ";Database=" + msEvlavelDatabase + ";Uid=evlavel;Pwd=<PASSWORD>;"
      msProvider = "SQLNCLI12"
      Return True
    End If


    Try
      regKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI11", RegistryKeyPermissionCheck.ReadSubTree)
    Catch ex As Exception
      regKey = Nothing
    End Try
    If regKey IsNot Nothing Then
      regKey.Close()
      ClearKHError()
      msConnectionString = "Provider=SQLNCLI11;Server=" + msEvlavelServer + ";Database=" + msEvlavelDatabase + ";Uid=evlavel;Pwd=<PASSWORD>;"
      msProvider = "SQLNCLI11"
      Return True
    End If


    Try
      regKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI10", RegistryKeyPermissionCheck.ReadSubTree)
    Catch ex As Exception
      regKey = Nothing
    End Try
    If regKey IsNot Nothing Then
      regKey.Close()
      ClearKHError()
      msConnectionString = "Provider=SQLNCLI10;Server=" + msEvlavelServer + ";Database=" + msEvlavelDatabase + ";Uid=evlavel;Pwd=<PASSWORD>;"
      msProvider = "SQLNCLI10"
      Return True
    End If

    Try
      regKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI9", RegistryKeyPermissionCheck.ReadSubTree)
    Catch ex As Exception
      regKey = Nothing
    End Try
    If regKey IsNot Nothing Then
      regKey.Close()
      ClearKHError()
      ' The SQLNCLI9 key selects the provider named SQLNCLI, the same string the plain SQLNCLI
      ' check below produces.
      msConnectionString = "Provider=SQLNCLI;Server=" + msEvlavelServer + ";Database=" + msEvlavelDatabase + ";Uid=evlavel;Pwd=<PASSWORD>;"
      msProvider = "SQLNCLI"
      Return True
    End If


    Try
      regKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI", RegistryKeyPermissionCheck.ReadSubTree)
    Catch ex As Exception
      regKey = Nothing
    End Try
    If regKey IsNot Nothing Then
      regKey.Close()
      ClearKHError()
      msConnectionString = "Provider=SQLNCLI;Server=" + msEvlavelServer + ";Database=" + msEvlavelDatabase + ";Uid=evlavel;Pwd=<PASSWORD>;"
      msProvider = "SQLNCLI"
      Return True
    End If


    Try
      regKey = Registry.ClassesRoot.OpenSubKey("SQLOLEDB", RegistryKeyPermissionCheck.ReadSubTree)
    Catch ex As Exception
      regKey = Nothing
    End Try
    If regKey IsNot Nothing Then
      regKey.Close()
      ClearKHError()
      ' This oldest provider uses the Data Source, Initial Catalog, User Id and Password keywords
      ' instead of Server, Database, Uid and Pwd.
      msConnectionString = "Provider=SQLOLEDB;Data Source=" + msEvlavelServer + ";Initial Catalog=" + msEvlavelDatabase + ";User Id=evlavel;Password=<PASSWORD>;"
      msProvider = "SQLOLEDB"
      Return True
    End If


    ' Reached only when none of the six registry keys exists; msConnectionString keeps its
    ' previous value.
    Call SetKHError(KHErrorCodes.UnableToBuildConnectionString, "Unable to build connection string")
    Return False

  End Function


  ''' <summary>
  ''' Returns the shared open connection, creating and caching one if needed. It returns Nothing on
  ''' failure, with ConnectionFailure set and any exception added to ExceptionList.
  ''' </summary>
  Public Function EvlavelConnection() As OleDbConnection
    Dim oRet As OleDbConnection
    Dim bError As Boolean

    If moConn IsNot Nothing Then
      ' A cached connection that is no longer open is closed, disposed and dropped, so a fresh one
      ' is built below.
      If moConn.State <> ConnectionState.Open Then
        Call SetKHError(KHErrorCodes.ConnectionFailure, "Connection closed or broken")
        Try
          moConn.Close()
        Catch ex As Exception
          ' Each cleanup failure is recorded but does not stop the reconnect.
          moExceptionList.Add(ex)
        End Try
        Try
          moConn.Dispose()
        Catch ex As Exception
          moExceptionList.Add(ex)
        End Try
        Try
          moConn = Nothing
        Catch ex As Exception
          moExceptionList.Add(ex)
        End Try
      Else
        '//Existing connection is OK so return it
        Call ClearKHError()
        Return moConn
      End If
    Else
      '//No existing connection so continue
      Call SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string")
    End If


    ' No connection string, for example when construction stopped early, means no attempt to
    ' connect.
    If msConnectionString = "" Then Return Nothing

    oRet = Nothing
    bError = False
    '//Create a new connection
    Try
      ' The message names the server and database, so a failed Open leaves them in KHError for
      ' diagnosis.
      Call SetKHError(KHErrorCodes.ConnectionFailure, "Connection failed: Server=" + msEvlavelServer + ";Database=" + msEvlavelDatabase)
      oRet = New OleDbConnection
      oRet.ConnectionString = msConnectionString
      oRet.Open()
    Catch ex As Exception
      ' The exception goes into ExceptionList; KHError keeps only the descriptive message set
      ' above.
      moExceptionList.Add(ex)
      bError = True
    End Try

    If bError = True Then
      Try
        ' A connection that opened but then failed is closed before being discarded.
        If oRet IsNot Nothing AndAlso oRet.State = ConnectionState.Open Then
          oRet.Close()
        End If
      Catch ex As Exception
        '//Do nothing
      End Try
      oRet = Nothing
    End If

    If oRet Is Nothing Then Return Nothing

    Call ClearKHError()
    ' Only a connection that opened successfully replaces the cached one.
    moConn = oRet
    Return oRet

  End Function


  ''' <summary>
  ''' Runs ad-hoc SQL, loads the first result set into moTable and points the cursor at row 0.
  ''' Callers can read RowItemString at once and move on with ReadNext. Returns False on failure,
  ''' with DataError and the SQL text in KHError.
  ''' </summary>
  Public Function GetSQLTable(strSQL As String) As Boolean
    Dim oConn As OleDbConnection
    Dim oAdapt As OleDbDataAdapter
    Dim oDS As DataSet

    ' The previous result and cursor are dropped first, so a failed query leaves nothing from the
    ' last one to read.
    If moRow IsNot Nothing Then
      Try
        moRow = Nothing
      Catch ex As Exception

      End Try
    End If

    If moTable IsNot Nothing Then
      Try
        moTable.Dispose()
        moTable = Nothing
      Catch ex As Exception

      End Try
    End If
    mnTableRowIndex = 0

    '//Get connection
    oConn = Me.EvlavelConnection()
    ' The error state from EvlavelConnection is left as it is.
    If oConn Is Nothing Then Return False

    oAdapt = Nothing
    oDS = Nothing
    ' The error is set before each stage and cleared only at the end, so a failure reports the
    ' stage that failed.
    Call SetKHError(KHErrorCodes.DataError, "Unable to run query")
    Try
      ' Building the adapter does not run the query; errors in the SQL appear in Fill below.
      oAdapt = New OleDbDataAdapter(strSQL, oConn)
      oDS = New DataSet

    Catch ex As Exception
      msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message & vbNewLine & vbNewLine & strSQL

      Try
        oDS.Dispose()
      Catch ex2 As Exception

      End Try
      Try
        oAdapt.Dispose()
      Catch ex2 As Exception

      End Try
      oAdapt = Nothing
      oDS = Nothing
      Return False
    End Try

    ' Covers a Try that finished without creating an adapter.
    If oAdapt Is Nothing Then
      Try
        oDS.Dispose()
      Catch ex2 As Exception

      End Try
      oDS = Nothing
      Return False
    End If


    Call SetKHError(KHErrorCodes.DataError, "Unable to retrieve data")
    Try
      ' AddWithKey also loads primary key information into the table; Passthrough keeps the source
      ' column names.
      oAdapt.MissingSchemaAction = MissingSchemaAction.AddWithKey
      oAdapt.MissingMappingAction = MissingMappingAction.Passthrough
      oAdapt.Fill(oDS)
    Catch ex As Exception
      msError = msError & vbNewLine & ex.ToString() & " - " & ex.Message & vbNewLine & vbNewLine & strSQL
      oDS = Nothing
      oAdapt.Dispose()
      oAdapt = Nothing
      Return False
    End Try
    oAdapt.Dispose()
    oAdapt = Nothing

    ' A statement that returns no result set, such as an UPDATE, produces no table and therefore
    ' returns False.
    If oDS.Tables.Count = 0 Then
      'No tables exist.
      Call SetKHError(KHErrorCodes.DataError, "No tables returned")
      oDS.Dispose()
      Return False
    End If

    'Assign table to the DataTable
    moTable = oDS.Tables(0)
    mnTableRowIndex = 0
    ' An empty result leaves moRow as Nothing, so RowItemString falls back to the table path and
    ' returns an empty string.
    If moTable.Rows.Count > 0 Then
      Try
        moRow = moTable.Rows(0)
      Catch ex As Exception

      End Try
    End If
    ' Only the first table is kept in moTable; any further result sets are discarded.
    oDS.Dispose()

    Call ClearKHError()
    Return True

  End Function

  ''' <summary>
  ''' Moves the cursor back to row 0 of the last GetSQLTable result. An empty table is disposed, and
  ''' False is returned when there is no table.
  ''' </summary>
  Public Function ReadFirst() As Boolean
    Dim nCount As Integer

    moRow = Nothing
    If moTable Is Nothing Then
      mnTableRowIndex = 0
      Return False
    End If

    nCount = 0
    Try
      nCount = moTable.Rows.Count
    Catch ex As Exception

    End Try
    ' An empty result is released here, so later cursor calls return False or an empty string
    ' until the next GetSQLTable.
    If nCount = 0 Then
      Try
        moTable.Dispose()
        moTable = Nothing
        mnTableRowIndex = 0
      Catch ex As Exception

      End Try
      Return False
    End If

    mnTableRowIndex = 0
    moRow = moTable.Rows(mnTableRowIndex)
    Return True

  End Function


  ''' <summary>
  ''' Advances the cursor one row. Running past the end disposes the table, so the cursor cannot be
  ''' reused without a new GetSQLTable.
  ''' </summary>
  Public Function ReadNext()
    Dim nCount As Integer
    moRow = Nothing
    If moTable Is Nothing Then
      mnTableRowIndex = 0
      Return False
    End If

    nCount = 0
    Try
      nCount = moTable.Rows.Count
    Catch ex As Exception

    End Try

    mnTableRowIndex = mnTableRowIndex + 1
    ' With 3 rows, GetSQLTable leaves index 0; ReadNext moves to 1 and then 2, returning True. A
    ' third call reaches 3, which is at least the count, so the table is disposed and False is
    ' returned.
    If mnTableRowIndex >= nCount Then
      Try
        moTable.Dispose()
        moTable = Nothing
        mnTableRowIndex = 0
      Catch ex As Exception

      End Try
      Return False
    End If

    moRow = moTable.Rows(mnTableRowIndex)
    Return True

  End Function


  ''' <summary>
  ''' Returns the named column of the current row as a string; DBNull gives an empty string and
  ''' dates get a fixed sortable form. An unknown column, or no current row, also gives an empty
  ''' string rather than an error.
  ''' </summary>
  Public Function RowItemString(sItemName As String) As Object
    Dim sValue As String
    Dim nCount As Integer
    Dim sType As String

    If moRow IsNot Nothing Then
      Try
        sValue = ""
        sType = moRow.Item(sItemName).GetType.ToString
        Select Case sType
          ' Type names are compared as full .NET names, so only exact DBNull and DateTime values
          ' get special handling.
          Case "System.DBNull"
            sValue = ""
          Case "System.DateTime"
            Dim oDate As Date = moRow.Item(sItemName)
            ' Gives a 17-character string with no separators: four-digit year, month, day, 24-hour
            ' hour, minute, second and milliseconds, each zero-padded.
            sValue = oDate.ToString("yyyyMMddHHmmssfff")
          Case Else
            sValue = moRow.Item(sItemName).ToString
        End Select
        Return sValue
      Catch ex As Exception

      End Try
    End If

    ' Reached when there is no current row or the column lookup above threw, such as for an
    ' unknown column name.
    If moTable Is Nothing Then
      mnTableRowIndex = 0
      Return ""
    End If

    nCount = 0
    Try
      nCount = moTable.Rows.Count
    Catch ex As Exception

    End Try
    ' An index past the end releases the table in the same way as ReadNext.
    If mnTableRowIndex >= nCount Then
      Try
        moTable.Dispose()
        moTable = Nothing
        mnTableRowIndex = 0
      Catch ex As Exception

      End Try
      Return ""
    End If

    sValue = ""
    Try
      ' This path uses plain ToString, so dates here are not given the sortable format above.
      sValue = moTable.Rows(mnTableRowIndex).Item(sItemName).ToString()
    Catch ex As Exception

    End Try
    Return sValue

  End Function

  ''' <summary>
  ''' Executes ad-hoc SQL on the shared connection with no transaction or result set. Returns True
  ''' only if execution succeeded; failures are written through LogError and described in KHError.
  ''' </summary>
  Public Function RunSQLCommand(strSQL As String) As Boolean
    Dim oConn As OleDbConnection
    Dim oCmd As OleDbCommand

    '-- Get SQL Connection
    oConn = Me.EvlavelConnection()
    If oConn Is Nothing Then Return False

    Call SetKHError(KHErrorCodes.CommandFailure, "Failed to create command object")
    oCmd = Nothing
    Try
      oCmd = New OleDbCommand(strSQL, oConn)
    Catch ex As Exception
      Try
        ' LogError is wrapped so that a failure while logging cannot hide the original result.
        Call LogError(ex)
      Catch
      End Try
      ' The error is set after LogError, because logging goes through EvlavelConnection, which
      ' clears the error state when it gets a connection.
      Call SetKHError(KHErrorCodes.CommandFailure, "Failed to create command object" & vbNewLine & ex.ToString() & " - " & ex.Message)
      oCmd = Nothing
      Return False
    End Try

    Call SetKHError(KHErrorCodes.CommandFailure, "Failed to execute command")
    Try
      ' The number of affected rows is not returned.
      oCmd.ExecuteNonQuery()
    Catch ex As Exception
      Try
        Call LogError(ex)
      Catch
      End Try
      Call SetKHError(KHErrorCodes.CommandFailure, "Failed to execute command" & vbNewLine & ex.ToString() & " - " & ex.Message)
      oCmd.Dispose()
      oCmd = Nothing
      Return False
    End Try
    oCmd.Dispose()
    oCmd = Nothing

    Call ClearKHError()
    Return True

  End Function


  ''' <summary>
  ''' Releases the current result table, the cursor row and the shared connection. The next database
  ''' call opens a fresh connection with the current connection string.
  ''' </summary>
  Public Sub CloseConnection()
    moRow = Nothing
    If moTable IsNot Nothing Then
      Try
        moTable.Dispose()
      Catch ex As Exception

      End Try
      Try
        moTable = Nothing
      Catch ex As Exception

      End Try
    End If

    If moConn IsNot Nothing Then
      Try
        moConn.Close()
      Catch ex As Exception

      End Try
      Try
        moConn.Dispose()
      Catch ex As Exception

      End Try
      moConn = Nothing
    End If

  End Sub

  ''' <summary>
  ''' Never returns Nothing; the live list is returned when one exists, so later errors and
  ''' ClearKHError calls affect what the caller sees.
  ''' </summary>
  Public Function ExceptionList() As List(Of Exception)
    If moExceptionList Is Nothing Then Return New List(Of Exception)
    Return moExceptionList
  End Function


  ''' <summary>
  ''' Runs a stored procedure with no parameters inside a transaction and returns its first result
  ''' set as a DataTable, or Nothing on failure. With bKeepConnectionOpen False the shared
  ''' connection is closed and disposed afterwards, and the next EvlavelConnection call replaces it.
  ''' </summary>
  Public Function FillDataTable(procedureName As String, Optional bKeepConnectionOpen As Boolean = True) As DataTable
    Dim oConn As OleDbConnection
    Dim oCmd As OleDbCommand
    Dim oAdapt As OleDbDataAdapter
    Dim oTable As DataTable = Nothing

    '-- Get SQL Connection
    oConn = Me.EvlavelConnection()
    ' No connection means no command; the error state from EvlavelConnection stays as it is.
    If oConn Is Nothing Then Return Nothing

    '-- Set up command
    '-- Call blank sproc
    oCmd = Nothing
    ' procedureName is treated as a stored procedure name, not SQL text.
    Try
      oCmd = New OleDbCommand(procedureName, oConn)
      oCmd.CommandType = CommandType.StoredProcedure
    Catch ex As Exception
      Try
        oCmd.Dispose()
      Catch ex3 As Exception
        Call SetKHError(KHErrorCodes.CommandFailure, ex3.ToString() & vbNewLine & ex3.Message)
      End Try
      Try
        Call LogError(ex)
      Catch
      End Try
      Return Nothing
    End Try

    '-- Create the command adapter
    oAdapt = Nothing
    Try
      oAdapt = New OleDbDataAdapter()
      oAdapt.SelectCommand = oCmd
    Catch ex As Exception
      Try
        Call LogError(ex)
      Catch
      End Try
      Call SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
      Try
        oCmd.Dispose()
      Catch ex2 As Exception

      End Try
      Try
        oAdapt.Dispose()
      Catch ex2 As Exception

      End Try
      Return Nothing
    End Try

    '-- Update database
    Using oTran As OleDbTransaction = oConn.BeginTransaction
      Try
        ' The command must be enlisted in the transaction explicitly before it runs on a
        ' connection that has an open transaction.
        oAdapt.SelectCommand().Transaction = oTran
        ' Allows up to 120 seconds for the procedure.
        oAdapt.SelectCommand().CommandTimeout = 120
        oAdapt.MissingSchemaAction = MissingSchemaAction.AddWithKey
        oAdapt.MissingMappingAction = MissingMappingAction.Passthrough

        oTable = New DataTable
        oAdapt.Fill(oTable)

        ' The commit comes before Return, and the Finally block below still runs after the Return.
        oTran.Commit()
        Return oTable
      Catch ex As Exception
        '-- Rollback
        Call SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
        Try
          ' Rollback failures are ignored, so the logged exception is the original one.
          oTran.Rollback()
        Catch ex2 As Exception

        End Try
        Try
          Call LogError(ex)
        Catch
        End Try
        Try
          oTable.Dispose()
        Catch ex2 As Exception

        End Try
        oTable = Nothing

        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oAdapt.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          ' On failure the connection is disposed whatever bKeepConnectionOpen says; moConn still
          ' refers to it, so the next EvlavelConnection call finds it not open and replaces it.
          oConn.Dispose()
        Catch ex2 As Exception

        End Try
        Return Nothing
      Finally
        ' Runs after both the success and failure paths; the command and adapter are always
        ' disposed here, the connection only on request.
        If bKeepConnectionOpen = False Then
          Try
            If oConn.State = ConnectionState.Open Then oConn.Close()
          Catch ex3 As Exception

          End Try
        End If
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oAdapt.Dispose()
        Catch ex3 As Exception

        End Try
        If bKeepConnectionOpen = False Then
          Try
            oConn.Dispose()
          Catch ex2 As Exception

          End Try
        End If
      End Try
    End Using

  End Function


  ''' <summary>
  ''' Same as the overload above, but first adds the given parameters to the command; Nothing means
  ''' no parameters.
  ''' </summary>
  Public Function FillDataTable(procedureName As String, parameters() As OleDbParameter, Optional bKeepConnectionOpen As Boolean = True) As DataTable
    Dim oConn As OleDbConnection
    Dim oCmd As OleDbCommand
    Dim oAdapt As OleDbDataAdapter
    Dim oTable As DataTable = Nothing

    '-- Get SQL Connection
    oConn = Me.EvlavelConnection()
    If oConn Is Nothing Then Return Nothing

    '-- Set up command
    '-- Call blank sproc
    oCmd = Nothing
    Try
      oCmd = New OleDbCommand(procedureName, oConn)
      oCmd.CommandType = CommandType.StoredProcedure
    Catch ex As Exception

      Try
        oCmd.Dispose()
      Catch ex3 As Exception
        Call SetKHError(KHErrorCodes.CommandFailure, ex3.ToString() & vbNewLine & ex3.Message)
      End Try

      Try
        Call LogError(ex)
      Catch
      End Try
      Return Nothing
    End Try

    ' The parameter objects are added to this command's collection, outside the transaction's Try,
    ' so an error here is not logged or rolled back.
    If parameters IsNot Nothing Then
      oCmd.Parameters.AddRange(parameters)
    End If

    '-- Create the command adapter
    oAdapt = Nothing
    Try
      oAdapt = New OleDbDataAdapter()
      oAdapt.SelectCommand = oCmd
    Catch ex As Exception

      Try
        Call LogError(ex)
      Catch
      End Try
      Call SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
      Try
        oCmd.Dispose()
      Catch ex2 As Exception

      End Try
      Try
        oAdapt.Dispose()
      Catch ex2 As Exception

      End Try
      Return Nothing
    End Try

    ' BeginTransaction needs an open connection, so it is reopened if needed.
    If oConn.State <> ConnectionState.Open Then oConn.Open()

    '-- Update database
    Using oTran As OleDbTransaction = oConn.BeginTransaction
      Try
        oAdapt.SelectCommand().Transaction = oTran
        oAdapt.SelectCommand().CommandTimeout = 120
        oAdapt.MissingSchemaAction = MissingSchemaAction.AddWithKey
        oAdapt.MissingMappingAction = MissingMappingAction.Passthrough

        oTable = New DataTable
        oAdapt.Fill(oTable)
        oTran.Commit()
        Return oTable
      Catch ex As Exception
        '-- Rollback
        Call SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
        Try
          oTran.Rollback()
        Catch ex2 As Exception

        End Try
        Try
          Call LogError(ex)
        Catch
        End Try
        Try
          oTable.Dispose()
        Catch ex2 As Exception

        End Try
        oTable = Nothing

        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oAdapt.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oConn.Dispose()
        Catch ex2 As Exception

        End Try
        Return Nothing
      Finally
        If bKeepConnectionOpen = False Then
          Try
            If oConn.State = ConnectionState.Open Then oConn.Close()
          Catch ex3 As Exception

          End Try
        End If
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oAdapt.Dispose()
        Catch ex3 As Exception

        End Try
        If bKeepConnectionOpen = False Then
          Try
            oConn.Dispose()
          Catch ex2 As Exception

          End Try
        End If
      End Try
    End Using

  End Function


  ''' <summary>
  ''' Like FillDataTable, but fills a DataSet so that a procedure returning several result sets
  ''' yields one table per set.
  ''' </summary>
  Public Function FillDataSet(procedureName As String, Optional bKeepConnectionOpen As Boolean = True) As DataSet
    Dim oConn As OleDbConnection
    Dim oCmd As OleDbCommand
    Dim oAdapt As OleDbDataAdapter
    Dim oDataSet As DataSet = Nothing

    '-- Get SQL Connection
    oConn = Me.EvlavelConnection()
    If oConn Is Nothing Then Return Nothing

    '-- Set up command
    '-- Call blank sproc
    oCmd = Nothing
    Try
      oCmd = New OleDbCommand(procedureName, oConn)
      oCmd.CommandType = CommandType.StoredProcedure
    Catch ex As Exception

      Try
        oCmd.Dispose()
      Catch ex3 As Exception
        Try
          Call LogError(ex3)
        Catch
        End Try
        Call SetKHError(KHErrorCodes.CommandFailure, ex3.ToString() & vbNewLine & ex3.Message)
      End Try
      Return Nothing
    End Try

    '-- Create the command adapter
    oAdapt = Nothing
    Try
      oAdapt = New OleDbDataAdapter()
      oAdapt.SelectCommand = oCmd
    Catch ex As Exception

      Try
        Call LogError(ex)
      Catch
      End Try
      Call SetKHError(KHErrorCodes.CommandFailure, String.Concat(ex.ToString(), vbNewLine, ex.Message))
      Try
        oCmd.Dispose()
      Catch ex2 As Exception

      End Try
      Try
        oAdapt.Dispose()
      Catch ex2 As Exception

      End Try
      Return Nothing
    End Try

    If oConn.State <> ConnectionState.Open Then oConn.Open()

    '-- Update database
    Using oTran As OleDbTransaction = oConn.BeginTransaction
      Try
        oAdapt.SelectCommand().Transaction = oTran
        oAdapt.SelectCommand().CommandTimeout = 120
        oAdapt.MissingSchemaAction = MissingSchemaAction.AddWithKey
        oAdapt.MissingMappingAction = MissingMappingAction.Passthrough
        oDataSet = New DataSet
        ' Fill names the tables Table, Table1 and so on, in the order the procedure returns them.
        oAdapt.Fill(oDataSet)
        oTran.Commit()
        Return oDataSet
      Catch ex As Exception
        '-- Rollback
        Call SetKHError(KHErrorCodes.CommandFailure, String.Concat(ex.ToString(), vbNewLine, ex.Message))
        Try
          oTran.Rollback()
        Catch ex2 As Exception

        End Try
        Try
          Call LogError(ex)
        Catch
        End Try
        Try
          oDataSet.Dispose()
        Catch ex2 As Exception

        End Try
        oDataSet = Nothing

        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oAdapt.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oConn.Dispose()
        Catch ex2 As Exception

        End Try
        Return Nothing
      Finally
        If bKeepConnectionOpen = False Then
          Try
            If oConn.State = ConnectionState.Open Then oConn.Close()
          Catch ex3 As Exception

          End Try
        End If
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oAdapt.Dispose()
        Catch ex3 As Exception

        End Try
        If bKeepConnectionOpen = False Then
          Try
            oConn.Dispose()
          Catch ex2 As Exception

          End Try
        End If
      End Try
    End Using

  End Function


  ''' <summary>
  ''' DataSet version that also adds the given parameters before the adapter is built.
  ''' </summary>
  Public Function FillDataSet(procedureName As String, parameters() As OleDbParameter, Optional bKeepConnectionOpen As Boolean = True) As DataSet
    Dim oConn As OleDbConnection
    Dim oCmd As OleDbCommand
    Dim oAdapt As OleDbDataAdapter
    Dim oDataSet As DataSet = Nothing

    '-- Get SQL Connection
    oConn = Me.EvlavelConnection()
    If oConn Is Nothing Then Return Nothing

    '-- Set up command
    '-- Call blank sproc
    oCmd = Nothing
    Try
      oCmd = New OleDbCommand(procedureName, oConn)
      oCmd.CommandType = CommandType.StoredProcedure
    Catch ex As Exception

      Try
        oCmd.Dispose()
      Catch ex3 As Exception
        Try
          Call LogError(ex3)
        Catch
        End Try
        Call SetKHError(KHErrorCodes.CommandFailure, String.Concat(ex3.ToString(), vbNewLine, ex3.Message))
      End Try

      Return Nothing
    End Try

    If parameters IsNot Nothing Then
      oCmd.Parameters.AddRange(parameters)
    End If

    '-- Create the command adapter
    oAdapt = Nothing
    Try
      oAdapt = New OleDbDataAdapter()
      oAdapt.SelectCommand = oCmd
    Catch ex As Exception
      Try
        Call LogError(ex)
      Catch
      End Try
      Call SetKHError(KHErrorCodes.CommandFailure, String.Concat(ex.ToString(), vbNewLine, ex.Message))
      Try
        oCmd.Dispose()
      Catch ex2 As Exception

      End Try
      Try
        oAdapt.Dispose()
      Catch ex2 As Exception

      End Try
      Return Nothing
    End Try

    If oConn.State <> ConnectionState.Open Then oConn.Open()

    '-- Update database
    Using oTran As OleDbTransaction = oConn.BeginTransaction
      Try
        oAdapt.SelectCommand().Transaction = oTran
        oAdapt.SelectCommand().CommandTimeout = 120
        oAdapt.MissingSchemaAction = MissingSchemaAction.AddWithKey
        oAdapt.MissingMappingAction = MissingMappingAction.Passthrough
        oDataSet = New DataSet
        oAdapt.Fill(oDataSet)
        oTran.Commit()
        Return oDataSet
      Catch ex As Exception
        '-- Rollback
        Call SetKHError(KHErrorCodes.CommandFailure, String.Concat(ex.ToString(), vbNewLine, ex.Message))
        Try
          oTran.Rollback()
        Catch ex2 As Exception

        End Try
        Try
          Call LogError(ex)
        Catch
        End Try
        Try
          oDataSet.Dispose()
        Catch ex2 As Exception

        End Try
        oDataSet = Nothing

        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oAdapt.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oConn.Dispose()
        Catch ex2 As Exception

        End Try
        Return Nothing
      Finally
        If bKeepConnectionOpen = False Then
          Try
            If oConn.State = ConnectionState.Open Then oConn.Close()
          Catch ex3 As Exception

          End Try
        End If
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oAdapt.Dispose()
        Catch ex3 As Exception

        End Try
        If bKeepConnectionOpen = False Then
          Try
            oConn.Dispose()
          Catch ex2 As Exception

          End Try
        End If
      End Try
    End Using


  End Function


  ''' <summary>
  ''' Runs a stored procedure in a transaction and returns the first column of its first row, or
  ''' Nothing on any failure. A procedure that returns no rows also gives Nothing, so the two cases
  ''' look the same to the caller.
  ''' </summary>
  Public Function ExecuteScalar(procedureName As String, Optional bKeepConnectionOpen As Boolean = True) As Object
    Dim oConn As OleDbConnection
    Dim oCmd As OleDbCommand
    Dim oReturn As Object

    '-- Get SQL Connection
    oConn = Me.EvlavelConnection()
    If oConn Is Nothing Then Return Nothing

    '-- Set up command
    '-- Call blank sproc
    oCmd = Nothing
    Try
      oCmd = New OleDbCommand(procedureName, oConn)
      oCmd.CommandType = CommandType.StoredProcedure
    Catch ex As Exception
      Try
        oCmd.Dispose()
      Catch ex3 As Exception
        Try
          Call LogError(ex3)
        Catch
        End Try
        Call SetKHError(KHErrorCodes.CommandFailure, ex3.ToString() & vbNewLine & ex3.Message)
      End Try
      Return Nothing
    End Try

    If oConn.State <> ConnectionState.Open Then oConn.Open()

    '-- Update database
    Using oTran As OleDbTransaction = oConn.BeginTransaction
      Try
        oCmd.Transaction() = oTran
        ' The transaction is committed only after the scalar has been read.
        oReturn = oCmd.ExecuteScalar()
        oTran.Commit()
        Return oReturn
      Catch ex As Exception
        '-- Rollback
        Call SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
        Try
          oTran.Rollback()
        Catch ex2 As Exception

        End Try
        Try
          Call LogError(ex)
        Catch
        End Try
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oConn.Dispose()
        Catch ex2 As Exception

        End Try
        Return Nothing
      Finally
        If bKeepConnectionOpen = False Then
          Try
            If oConn.State = ConnectionState.Open Then oConn.Close()
          Catch ex3 As Exception

          End Try
        End If
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        If bKeepConnectionOpen = False Then
          Try
            oConn.Dispose()
          Catch ex2 As Exception

          End Try
        End If
      End Try
    End Using


  End Function


  ''' <summary>
  ''' Scalar version with parameters; here the parameters are added inside the transaction's Try, so
  ''' a failure while adding them is rolled back and logged.
  ''' </summary>
  Public Function ExecuteScalar(procedureName As String, parameters() As OleDbParameter, Optional bKeepConnectionOpen As Boolean = True) As Object
    Dim oConn As OleDbConnection
    Dim oCmd As OleDbCommand
    Dim oReturn As Object

    '-- Get SQL Connection
    oConn = Me.EvlavelConnection()
    If oConn Is Nothing Then Return Nothing

    '-- Set up command
    '-- Call blank sproc
    oCmd = Nothing
    Try
      oCmd = New OleDbCommand(procedureName, oConn)
      oCmd.CommandType = CommandType.StoredProcedure
    Catch ex As Exception
      Try
        oCmd.Dispose()
      Catch ex3 As Exception
        Try
          Call LogError(ex3)
        Catch
        End Try
        Call SetKHError(KHErrorCodes.CommandFailure, ex3.ToString() & vbNewLine & ex3.Message)
      End Try
      Return Nothing
    End Try

    If oConn.State <> ConnectionState.Open Then oConn.Open()

    '-- Update database
    Using oTran As OleDbTransaction = oConn.BeginTransaction
      Try
        If parameters IsNot Nothing Then
          oCmd.Parameters.AddRange(parameters)
        End If
        oCmd.Transaction() = oTran
        oReturn = oCmd.ExecuteScalar()
        oTran.Commit()
        Return oReturn
      Catch ex As Exception
        '-- Rollback
        Call SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
        Try
          oTran.Rollback()
        Catch ex2 As Exception

        End Try
        Try
          Call LogError(ex)
        Catch
        End Try
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oConn.Dispose()
        Catch ex2 As Exception

        End Try
        Return Nothing
      Finally
        If bKeepConnectionOpen = False Then
          Try
            If oConn.State = ConnectionState.Open Then oConn.Close()
          Catch ex3 As Exception

          End Try
        End If
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        If bKeepConnectionOpen = False Then
          Try
            oConn.Dispose()
          Catch ex2 As Exception

          End Try
        End If
      End Try
    End Using


  End Function


  ''' <summary>
  ''' Runs a stored procedure in a transaction and returns the count from ExecuteNonQuery. It
  ''' returns -1 when there is no connection, -2 when the command cannot be built and -3 when
  ''' execution fails. Because ExecuteNonQuery itself can return -1, callers use KHErrorCode to tell
  ''' that case apart.
  ''' </summary>
  Public Function ExecuteNonQuery(procedureName As String, Optional bKeepConnectionOpen As Boolean = True) As Integer
    Dim oConn As OleDbConnection
    Dim oCmd As OleDbCommand
    Dim nReturn As Integer

    '-- Get SQL Connection
    oConn = Me.EvlavelConnection()
    If oConn Is Nothing Then Return -1

    '-- Set up command
    '-- Call blank sproc
    oCmd = Nothing
    Try
      oCmd = New OleDbCommand(procedureName, oConn)
      oCmd.CommandType = CommandType.StoredProcedure
    Catch ex As Exception
      Try
        oCmd.Dispose()
      Catch ex3 As Exception
        Try
          Call LogError(ex3)
        Catch
        End Try
        Call SetKHError(KHErrorCodes.CommandFailure, ex3.ToString() & vbNewLine & ex3.Message)
      End Try
      ' -2 marks a failure before anything ran, so there is nothing to roll back.
      Return -2
    End Try

    If oConn.State <> ConnectionState.Open Then oConn.Open()

    '-- Update database
    Using oTran As OleDbTransaction = oConn.BeginTransaction
      Try
        oCmd.Transaction() = oTran
        nReturn = oCmd.ExecuteNonQuery()
        oTran.Commit()
        Return nReturn
      Catch ex As Exception
        '-- Rollback
        Call SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
        Try
          oTran.Rollback()
        Catch ex2 As Exception

        End Try
        Try
          Call LogError(ex)
        Catch
        End Try
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oConn.Dispose()
        Catch ex2 As Exception

        End Try
        ' -3 means the transaction was rolled back.
        Return -3
      Finally
        If bKeepConnectionOpen = False Then
          Try
            If oConn.State = ConnectionState.Open Then oConn.Close()
          Catch ex3 As Exception

          End Try
        End If
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        If bKeepConnectionOpen = False Then
          Try
            oConn.Dispose()
          Catch ex2 As Exception

          End Try
        End If
      End Try
    End Using

  End Function

  ''' <summary>
  ''' Parameter version used by LogError. It skips logging when the failing procedure is
  ''' spInsertErrorLog itself.
  ''' </summary>
  Public Function ExecuteNonQuery(procedureName As String, parameters() As OleDbParameter, Optional bKeepConnectionOpen As Boolean = True) As Integer
    Dim oConn As OleDbConnection
    Dim oCmd As OleDbCommand
    Dim oReturn As Integer

    '-- Get SQL Connection
    oConn = Me.EvlavelConnection()
    If oConn Is Nothing Then Return -1

    '-- Set up command
    '-- Call blank sproc
    oCmd = Nothing
    Try
      oCmd = New OleDbCommand(procedureName, oConn)
      oCmd.CommandType = CommandType.StoredProcedure
    Catch ex As Exception
      Try
        oCmd.Dispose()
      Catch ex3 As Exception
        Try
          ' Without this check, a failing log procedure would call LogError, which calls this
          ' method again, over and over.
          If procedureName <> "spInsertErrorLog" Then Call LogError(ex3)
        Catch
        End Try
        Call SetKHError(KHErrorCodes.CommandFailure, ex3.ToString() & vbNewLine & ex3.Message)
      End Try
      Return -2
    End Try

    If oConn.State <> ConnectionState.Open Then oConn.Open()

    '-- Update database
    Using oTran As OleDbTransaction = oConn.BeginTransaction
      Try
        If parameters IsNot Nothing Then
          oCmd.Parameters.AddRange(parameters)
        End If
        oCmd.Transaction() = oTran
        oReturn = oCmd.ExecuteNonQuery()
        oTran.Commit()
        Return oReturn
      Catch ex As Exception
        '-- Rollback
        Call SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
        Try
          oTran.Rollback()
        Catch ex2 As Exception

        End Try
        Try
          ' Same guard on the execution path: a failing spInsertErrorLog is not logged through
          ' itself.
          If procedureName <> "spInsertErrorLog" Then Call LogError(ex)
        Catch
        End Try
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        Try
          oConn.Dispose()
        Catch ex2 As Exception

        End Try
        Return -3
      Finally
        If bKeepConnectionOpen = False Then
          Try
            If oConn.State = ConnectionState.Open Then oConn.Close()
          Catch ex3 As Exception

          End Try
        End If
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        If bKeepConnectionOpen = False Then
          Try
            oConn.Dispose()
          Catch ex2 As Exception

          End Try
        End If
      End Try
    End Using

  End Function

  Public Function ExecuteReader(procedureName As String, parameter As OleDbParameter, Optional bKeepConnectionOpen As Boolean = True) As String
    Dim oConn As OleDbConnection
    Dim oCmd As OleDbCommand

    '-- Get SQL Connection
    oConn = Me.EvlavelConnection()
    If oConn Is Nothing Then Return Nothing

    oCmd = Nothing
    Try
      oCmd = New OleDbCommand(procedureName, oConn)
      oCmd.CommandType = CommandType.StoredProcedure
    Catch ex As Exception
      Try
        oCmd.Dispose()
      Catch ex3 As Exception
        Try
          Call LogError(ex3)
        Catch
        End Try
        Call SetKHError(KHErrorCodes.CommandFailure, ex3.ToString() & vbNewLine & ex3.Message)
      End Try
      Return Nothing
    End Try

    If oConn.State <> ConnectionState.Open Then oConn.Open()

    '-- Update database
    Using oTran As OleDbTransaction = oConn.BeginTransaction
      Try
        oCmd.Parameters.Add(parameter)
        oCmd.Transaction = oTran
        ' Output parameter values are available only once the reader is closed, so it is closed
        ' right away.
        oCmd.ExecuteReader().Close()
        oTran.Commit()

        ' Reads the value after the commit; the collection is looked up by name, not by the
        ' parameter passed in.
        Return oCmd.Parameters("@IsLogoChanged").Value.ToString()
      Finally
        ' No Catch precedes this Finally, so cleanup runs before any exception propagates.
        If bKeepConnectionOpen = False Then
          Try
            If oConn.State = ConnectionState.Open Then oConn.Close()
          Catch ex3 As Exception

          End Try
        End If
        Try
          oCmd.Dispose()
        Catch ex2 As Exception

        End Try
        If bKeepConnectionOpen = False Then
          Try
            oConn.Dispose()
          Catch ex2 As Exception

          End Try
        End If
      End Try
    End Using

  End Function


  ''' <summary>
  ''' Writes an exception to the database through spInsertErrorLog and returns "OK". If that fails,
  ''' it appends it to a text file and returns the file path, or returns "FAIL" if no file can be
  ''' written. The database route goes through ExecuteNonQuery and EvlavelConnection, so it changes
  ''' the shared error code, message and exception list.
  ''' </summary>
  Public Function LogError(objEx As Exception) As String

    Dim strErrLog As String
    Dim folder As String
    ' VB array bounds are inclusive, so (4) declares five parameters, indexes 0 to 4, in the order
    ' the procedure expects.
    Dim oParams(4) As OleDbParameter

    Try

      If CurrentHandlerCode <> "" Then
        oParams(0) = New OleDbParameter("@CurrentLogOn", CurrentHandlerCode)
      Else
        oParams(0) = New OleDbParameter("@CurrentLogOn", "")
      End If

      Try
        ' Exception text is limited to 500 characters; a 750-character ToString is cut to its
        ' first 500, while 500 or fewer go in whole.
        If objEx.ToString().Length < 501 Then
          oParams(1) = New OleDbParameter("@ExceptionMessage", objEx.ToString())
        Else
          oParams(1) = New OleDbParameter("@ExceptionMessage", objEx.ToString().Substring(0, 500))
        End If
      Catch
        '//Do nothing
      End Try
      oParams(2) = New OleDbParameter("@Source", objEx.Source)
      If objEx.TargetSite IsNot Nothing Then
        oParams(3) = New OleDbParameter("@MethodName", objEx.TargetSite.ToString())
      Else
        oParams(3) = New OleDbParameter("@MethodName", String.Empty)
      End If
      oParams(4) = New OleDbParameter("@StackTrace", objEx.StackTrace)

      ' Any result below -1, or any error left set (including the -1 no-connection case, which
      ' leaves ConnectionFailure), counts as failure and switches to the file log.
      If ExecuteNonQuery("spInsertErrorLog", oParams, True) < -1 OrElse mnErrorCode <> 0 Then Throw New Exception(msError)

      Return "OK"

    Catch ex As Exception

      Try
        ' First choice for the file log is the Evlavel\Errors folder under roaming AppData,
        ' created if missing.
        folder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        If Right(folder, 1) <> "\" Then folder = folder + "\"
        folder = folder + "Evlavel"
        If System.IO.Directory.Exists(folder) = False Then System.IO.Directory.CreateDirectory(folder)
        folder = folder + "\Errors"
        If System.IO.Directory.Exists(folder) = False Then System.IO.Directory.CreateDirectory(folder)
        folder = folder + "\"
      Catch ex2 As Exception
        folder = ""
      End Try

      ' An empty folder means the AppData attempt failed, so the user temp folder gets the same
      ' Evlavel\Errors structure.
      If folder = "" Then
        Try
          folder = System.IO.Path.GetTempPath()
          If Right(folder, 1) <> "\" Then folder = folder + "\"
          folder = folder + "Evlavel"
          If System.IO.Directory.Exists(folder) = False Then System.IO.Directory.CreateDirectory(folder)
          folder = folder + "\Errors"
          If System.IO.Directory.Exists(folder) = False Then System.IO.Directory.CreateDirectory(folder)
          folder = folder + "\"
        Catch ex2 As Exception
          folder = ""
          ' A message box is the last resort when neither folder can be created.
          MsgBox("Unable to log error" & vbNewLine & vbNewLine & objEx.ToString())
          Return "FAIL"
        End Try
      End If

      ' The file name includes the handler code, so handler "AB" writes LOGHandlerAB.txt and an
      ' empty code writes LOGHandler.txt.
      strErrLog = folder + "LOGHandler" + CurrentHandlerCode.ToString() + ".txt"

      Try
        If Not System.IO.File.Exists(strErrLog) Then
          ' Create returns an open stream, which is closed at once so the writer below can open
          ' the file.
          System.IO.File.Create(strErrLog).Close()
        End If

        ' The True argument appends, so each error adds a new block to the same file.
        Using w As New System.IO.StreamWriter(strErrLog, True)
          w.WriteLine("")
          w.WriteLine("")
          w.WriteLine("This is the current Error Logged Time : ")
          w.WriteLine("---------------------------------------------")
          w.WriteLine(Date.Now)
          w.WriteLine()
          w.WriteLine()
          w.WriteLine("This is the current Logged UserID : ")
          w.WriteLine("-------------------------------------------")
          w.WriteLine(intUserId.ToString())
          w.WriteLine()
          w.WriteLine()
          w.WriteLine("This is the current Error Message : ")
          w.WriteLine("--------------------------------------------")
          w.Write(objEx.Message)
          w.WriteLine()
          w.WriteLine()
          w.WriteLine("This is the current Source Error Log : ")
          w.WriteLine("-------------------------------------------")
          w.WriteLine(objEx.Source.ToString())
          w.WriteLine()
          w.WriteLine()
          w.WriteLine("This is the current TargetSite Error Log : ")
          w.WriteLine("-----------------------------------------------")
          w.WriteLine(objEx.TargetSite.ToString())
          w.WriteLine()
          w.WriteLine()
          w.WriteLine("This is the current StackTrace Error Log : ")
          w.WriteLine("-----------------------------------------------")
          w.Write(objEx.StackTrace.ToString())
        End Using

        Return strErrLog

      Catch
        Return "FAIL"
      End Try

    End Try

  End Function


  ''' <summary>
  ''' Reads any key from console.ini with the same 255-character limit as the other INI reads. It
  ''' returns an empty string when console.ini is unknown or the key is missing.
  ''' </summary>
  Public Function GetConsoleValue(sSection As String, sKey As String) As Object
    If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""
    Dim sReturn As String = Space(256)
    Dim nSize As Integer = 256
    Dim nReturn As Integer = 0
    nReturn = GetPrivateProfileString(sSection, sKey, "", sReturn, nSize, msEvlavelConsole)
    sReturn = Left(sReturn, nReturn)
    If String.IsNullOrEmpty(sReturn) Then sReturn = ""
    Return sReturn
  End Function
  ''' <summary>
  ''' Returns False without writing when no console.ini was located.
  ''' </summary>
  Public Function SetConsoleValue(sSection As String, sKey As String, sContent As String) As Boolean
    If String.IsNullOrEmpty(msEvlavelConsole) Then Return False
    Return WritePrivateProfileString(sSection, sKey, sContent, msEvlavelConsole)
  End Function

  ''' <summary>
  ''' Reads any key from the sam.ini found at construction; it returns an empty string when there
  ''' was none.
  ''' </summary>
  Public Function GetSAMValue(sSection As String, sKey As String) As Object
    If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return ""
    Dim sReturn As String = Space(256)
    Dim nSize As Integer = 256
    Dim nReturn As Integer = 0
    nReturn = GetPrivateProfileString(sSection, sKey, "", sReturn, nSize, msEvlavelSAMIni)
    sReturn = Left(sReturn, nReturn)
    If String.IsNullOrEmpty(sReturn) Then sReturn = ""
    Return sReturn
  End Function
  ''' <summary>
  ''' Returns False without writing when no sam.ini was found at construction.
  ''' </summary>
  Public Function SetSAMValue(sSection As String, sKey As String, sContent As String) As Boolean
    If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return False
    Return WritePrivateProfileString(sSection, sKey, sContent, msEvlavelSAMIni)
  End Function


  ''' <summary>
  ''' Reads a key from an INI file chosen by Where. For ExePath or ConsolePath, a bare name gets
  ''' ".ini" added and is placed beside sam.ini or console.ini; for AbsolutePath it is used as is.
  ''' Missing files give an empty string.
  ''' </summary>
  Public Function GetINIValue(Where As INIFileLocations, IniFile As String, sSection As String, sKey As String) As Object

    Select Case Where
      Case INIFileLocations.ExePath
        If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return ""

        Try
          ' The test looks for ".ini" anywhere in the name, ignoring case, so "print" becomes
          ' "print.ini" while "print.INI" stays as it is.
          If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
            IniFile = IniFile & ".ini"
          End If
          ' Everything up to and including the last backslash of the sam.ini path is kept, so for
          ' ...\App\sam.ini the name print.ini becomes ...\App\print.ini.
          IniFile = msEvlavelSAMIni.Substring(0, msEvlavelSAMIni.LastIndexOf("\") + 1) + IniFile
        Catch ex As Exception

        End Try

      Case INIFileLocations.ConsolePath
        If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""
        If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
          IniFile = IniFile & ".ini"
        End If
        ' Same placement beside console.ini, but without a Try, so an exception here reaches the
        ' caller.
        IniFile = msEvlavelConsole.Substring(0, msEvlavelConsole.LastIndexOf("\") + 1) + IniFile
    End Select

    Try
      ' Only existing files are read; a missing one gives an empty string instead of the Win32
      ' default.
      If System.IO.File.Exists(IniFile) = False Then
        Return ""
      End If
    Catch ex As Exception
      Return ""
    End Try

    Dim sReturn As String = Space(256)
    Dim nSize As Integer = 256
    Dim nReturn As Integer = 0
    nReturn = GetPrivateProfileString(sSection, sKey, "", sReturn, nSize, IniFile)
    sReturn = Left(sReturn, nReturn)
    If String.IsNullOrEmpty(sReturn) Then sReturn = ""
    Return sReturn

  End Function


  ''' <summary>
  ''' Writes a key to an INI file chosen the same way as in GetINIValue. It returns False without
  ''' writing when the base file is unknown or the target file does not exist.
  ''' </summary>
  Public Function SetINIValue(Where As INIFileLocations, IniFile As String, sSection As String, sKey As String, sContent As String) As Boolean

    Select Case Where
      Case INIFileLocations.ExePath
        If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return False
        Try
          If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
            IniFile = IniFile & ".ini"
          End If
          IniFile = msEvlavelSAMIni.Substring(0, msEvlavelSAMIni.LastIndexOf("\") + 1) + IniFile
        Catch ex As Exception

        End Try
      Case INIFileLocations.ConsolePath
        If String.IsNullOrEmpty(msEvlavelConsole) Then Return False
        If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then
          IniFile = IniFile & ".ini"
        End If
        IniFile = msEvlavelConsole.Substring(0, msEvlavelConsole.LastIndexOf("\") + 1) + IniFile
    End Select

    Try
      ' The existence check means this method never creates a new INI file.
      If System.IO.File.Exists(IniFile) = False Then
        Return False
      End If
    Catch ex As Exception
      Return False
    End Try

    Return WritePrivateProfileString(sSection, sKey, sContent, IniFile)

  End Function


#Region "IDisposable Support"
  ' To detect redundant calls
  Private disposedValue As Boolean

  ''' <summary>
  ''' Releases the result table and the shared connection when called from Dispose. Cleanup errors
  ''' are ignored so that disposal always finishes.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If moTable IsNot Nothing Then
          Try
            moTable.Dispose()
          Catch ex As Exception

          End Try
          moTable = Nothing
        End If
        If moConn IsNot Nothing Then
          Try
            moConn.Close()
          Catch ex As Exception

          End Try
          Try
            moConn.Dispose()
          Catch ex As Exception

          End Try
          moConn = Nothing
        End If
      End If
    End If
    ' Set even when disposing is False, so a later Dispose(True) does nothing.
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    ' Tells the runtime not to run a finalizer for this object, since Dispose has already released
    ' its resources.
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
