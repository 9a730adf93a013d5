Imports System.IO
Imports System.Text
Imports SuperULISAServiceDll.SuperULISADll

Module Utils

    ''' <summary>
    ''' Module-wide settings shared by the service. InitializeVariables fills them. Folder paths are
    ''' joined to file names by plain concatenation, so each one must end with a backslash.
    ''' </summary>
    Public strScriptPath As String
    Public strSuperULISAPath As String
    Public strSuperULISAConfigFile As String
    Public strSuperULISAScriptFile As String
    Public strSQLUpdatePath As String
    Public strSQLUpdateFile As String
    Public strDatabaseName As String
    Public strServerName As String
    Public strUserName As String
    Public strPassword As String
    Public strIncomingPath As String
    Public strFileExtension As String
    Public strDestinationFolder As String
    Public iExportBidi As Integer
    Public iPreProcess As Integer
    Public iGetData As Integer
    Public iPosProcess As Integer
    Public strIntervalGetData As String
    Public strIntervalForceExecution As String
    ''' <summary>
    ''' A value of 1 turns on debug log lines and shows a visible window for the alert script.
    ''' </summary>
    Public iDebug As Integer
    'BIDI files as input
    Public strIncomingPRCPath As String
    Public strIncomingOriginalPath As String

    Public strOutcomingPRCPath As String
    Public strOutcomingOriginalPath As String

    'TPID VARIABLES
    Public iUseTPID As Integer
    Public iPreProcessBidiFile As Integer
    Public strToTPIDPath As String
    Public strFromTPIDPath As String
    'Dako LINK VARIABLES
    Public strToDakoLinkPath As String
    Public strFromDakoLinkPath As String
    Public strExportToLISPath As String
    Public strBiDiPath As String

    Public iSuperULISAAddRecord As Integer

    ''' <summary>
    ''' Get infomation from txt file
    ''' </summary>
    ''' <param name="strPath">Path where the file will be</param>
    ''' <param name="strFile">File Name</param>
    ''' <param name="arrText">File information as arraylist</param>
    Public Sub GetInfoFromTXTFile(ByVal strPath As String, ByVal strFile As String, ByVal arrText As ArrayList)
        Dim aStream As StreamReader
        Dim strFileLine As String

        'Clears arrayList
        arrText.Clear()

        'Verifies if file exists
        If System.IO.File.Exists(strPath & strFile) = True Then

            ' Encoding.Default is the system ANSI code page, the same encoding WriteTXTFile writes
            ' with. If the file does not exist, the list stays empty after the Clear above.
            aStream = New StreamReader(strPath & strFile, System.Text.Encoding.Default)
            strFileLine = ""

            'While not eof put records in arraylist
            Do
                ' ReadLine returns Nothing only at the end of the file. Empty lines come back as
                ' "" and are kept.
                strFileLine = aStream.ReadLine()
                If Not strFileLine Is Nothing Then
                    arrText.Add(strFileLine)
                End If
            Loop While Not strFileLine Is Nothing

            'Closes file
            aStream.Close()
        End If
    End Sub

    ''' <summary>
    ''' Writes a txt file using arraylist item
    ''' </summary>
    ''' <param name="strPath">Path where the file will be written</param>
    ''' <param name="strFile">File Name</param>
    ''' <param name="arrText">Items to write on the file</param>
    ''' <param name="Append">True if the file will be appended at the end of the file, else it will be created</param>
    Public Sub WriteTXTFile(ByVal strPath As String, ByVal strFile As String, ByVal arrText As ArrayList, Optional ByVal Append As Boolean = False)

        Dim iCount As Integer
        Dim aStream As StreamWriter

        ' With Append False, an existing file is replaced. A failure while opening or writing the
        ' file reaches the caller; the stream is closed first.
        aStream = New StreamWriter(strPath & strFile, Append, System.Text.Encoding.Default)
        Try
            For iCount = 0 To arrText.Count - 1
                ' Removes embedded CR LF pairs so that each item becomes exactly one line. A lone
                ' CR or LF is left in place.
                aStream.WriteLine(Replace(arrText.Item(iCount), vbNewLine, ""))
            Next
            'Closes file
            aStream.Close()
            aStream.Dispose()
            aStream = Nothing

        Catch e As Exception
            If Not aStream Is Nothing Then
                aStream.Close()
                aStream.Dispose()
                aStream = Nothing
            End If
            Throw

        End Try


    End Sub

    ''' <summary>
    ''' Writes a string into a debug file
    ''' </summary>
    ''' <param name="strMessage">Debug message</param>
    Public Sub WriteTXTDebugFile(ByVal strMessage)
        Dim arrData As New ArrayList()

        ' Failures are swallowed, so debug logging never interrupts the caller.
        Try
            'Adds line in SuperULISADebug.log
            arrData.Add(Now() & vbTab & strMessage)
            WriteTXTFile(strSuperULISAPath, "SuperULISADebug.log", arrData, True)

        Catch et As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes a string into a error file
    ''' </summary>
    ''' <param name="strMessage">Error message</param>
    Public Sub WriteTXTErrorFile(ByVal strMessage)
        Dim arrData As New ArrayList()

        Try

            ' Messages that mention the debug log file are dropped, compared case-insensitively. A
            ' failing debug log therefore adds no error lines and does not start the alert script.
            If InStr(UCase(strMessage), UCase(strSuperULISAPath & "SuperULISADebug.log")) > 0 Then Exit Sub

            'Adds line in SuperULISAError.log
            arrData.Add(Now() & vbTab & strMessage)
            ' After the error log line, the message also goes to the alert script as one
            ' double-quoted argument. Inner double quotes become single quotes so the argument is
            ' not split. A failure to start the script is only logged, since reporting it would
            ' start the script again.
            WriteTXTFile(strSuperULISAPath, "SuperULISAError.log", arrData, True)

            'Executes script file 
            If InStr(strMessage, "Error on 'ExecuteScript'") = 0 Then Utils.ExecuteScript(strSuperULISAPath & strSuperULISAScriptFile, "SuperULISAServiceError " & Chr(34) & Replace(CStr(strMessage), Chr(34), "'") & Chr(34))

        Catch et As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes a string into a SQL update file
    ''' </summary>
    ''' <param name="strMessage">SQL command</param>
    Public Sub WriteSQLUpdateFile(ByVal strMessage)
        Dim strParameters As String
        strParameters = " using strMessage '" & strMessage & "'"
        Try
            Dim arrData As New ArrayList()
            arrData.Add(strMessage)
            ' Appends one line per call to the update file in the Posupdates folder under the
            ' program directory.
            Utils.WriteTXTFile(Utils.strSQLUpdatePath, Utils.strSQLUpdateFile, arrData, True)

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch et As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & et.ToString & strParameters)
        End Try

    End Sub

    ''' <summary>
    ''' Writes an XML string into a file in the export path
    ''' </summary>
    ''' <param name="strXML">XML As a String</param>
    ''' <param name="strFileName">File name</param>
    Public Sub WriteXMLListFile(ByVal strXML As String, ByVal strFileName As String)
        Dim arrData As New ArrayList()


        arrData.Add(strXML)
        ' Any file of the same name in the export folder is overwritten.
        WriteTXTFile(strExportToLISPath, strFileName, arrData)

    End Sub

    ''' <summary>
    ''' Initializes global variables
    ''' </summary>
    Public Sub InitializeVariables()
        Dim strParameters As String = ""
        Try
            Dim arrData As New ArrayList()

            'Gets current program's path
            strSuperULISAPath = My.Application.Info.DirectoryPath & "\"

            ' These names sit under the program folder and are fixed. Only the script file name
            ' comes from the configuration.
            strSQLUpdatePath = strSuperULISAPath & "Posupdates\"
            strSuperULISAConfigFile = "SuperULISAConfig.xml"
            strSuperULISAScriptFile = GetXMLConfigValue("scriptfilename")
            strSQLUpdateFile = "SQLUpdates.upd"

            strDatabaseName = GetXMLConfigValue("databasename")
            strServerName = GetXMLConfigValue("server")
            strUserName = GetXMLConfigValue("user")
            strPassword = GetXMLConfigValue("password")

            iExportBidi = 0
            strFileExtension = GetXMLConfigValue("parsefileextension")
            strIncomingPath = GetXMLConfigValue("incomingpath")
            ' CInt throws on an empty or non-numeric value. The Catch below then logs the error,
            ' and every setting after the failing one stays unassigned.
            iPreProcess = CInt(GetXMLConfigValue("preprocess"))
            iGetData = CInt(GetXMLConfigValue("getdata"))
            strIntervalGetData = GetXMLConfigValue("getdatainterval")
            iPosProcess = 0
            iDebug = CInt(GetXMLConfigValue("debug"))

            'BIDI files as input
            strIncomingPRCPath = strIncomingPath & "PRC\"
            strIncomingOriginalPath = strIncomingPath & "Original\"

            'TPID CONF
            iUseTPID = CInt(GetXMLConfigValue("usetpid"))
            iPreProcessBidiFile = CInt(GetXMLConfigValue("preprocessbidifile"))
            strExportToLISPath = GetXMLConfigValue("outcomingpath")
            iSuperULISAAddRecord = 1

            ' 5 minutes in milliseconds: 5 × 60 × 1000 = 300000, stored as text.
            strIntervalForceExecution = 5 * 60 * 1000

            ' Minutes become milliseconds with a 2-minute floor. "10" gives 600000, and "1" or "2"
            ' gives 120000. A non-numeric value is left as it was read.
            If IsNumeric(strIntervalGetData) = True Then
                'Converts the interval from minutes to milliseconds (at least 2 minutes)
                If CDbl(strIntervalGetData) > 2 Then
                    strIntervalGetData = CDbl(strIntervalGetData) * 60 * 1000
                Else
                    strIntervalGetData = 2 * 60 * 1000
                End If
            End If

            ' Order matters here. The TPID path fields are copied only after SetTPIDPaths and
            ' SetBidiEnableConfig have run.
            If iUseTPID = 1 Then
                SetTPIDPaths()
                SetBidiEnableConfig()

                'Verifies if it will export to TPID or to dako
                strDestinationFolder = strToTPIDPath
                strBiDiPath = strFromTPIDPath
            Else
                'Sets Dako Link paths
                strToDakoLinkPath = GetXMLConfigValue("dakolinktopath")
                strFromDakoLinkPath = GetXMLConfigValue("dakolinkfrompath")
                ' Set to 1 for Dako Link. The TPID branch does not assign it here, so it keeps the
                ' 0 set above unless a called routine changes it.
                iExportBidi = 1

                strDestinationFolder = strToDakoLinkPath
                strBiDiPath = strFromDakoLinkPath
            End If

            ' Configured folder paths are used as given, without ReviewPathName. The source folder
            ' value must end with a backslash for these subfolder paths to form.
            strOutcomingPRCPath = strBiDiPath & "PRC\"
            strOutcomingOriginalPath = strBiDiPath & "Original\"

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)

        Catch et As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & et.ToString & strParameters)

        End Try

    End Sub

    ''' <summary>
    ''' Runs a script file
    ''' </summary>
    ''' <param name="strScriptFile">Script file</param>
    ''' <param name="strParameters">Function parameters</param>
    Public Sub ExecuteScript(ByVal strScriptFile As String, ByVal strParameters As String)

        Dim strProcessInfo As String

        strProcessInfo = " using strScriptFile '" & strScriptFile & "', strParameters '" & strParameters & "'"

        Try
            Dim oProcUpdate As New Process

            'Start wscript process
            oProcUpdate.StartInfo.Arguments = Chr(34) & strScriptFile & Chr(34) & " " & strParameters
            oProcUpdate.StartInfo.FileName = Environment.SystemDirectory & "\WScript.exe "

            'Hides window
            If iDebug = 1 Then
                ' In debug mode the script window is shown and the shell is used. Otherwise the
                ' script runs hidden, without the shell, with standard output redirected.
                oProcUpdate.StartInfo.CreateNoWindow = False
                oProcUpdate.StartInfo.ErrorDialog = True
                oProcUpdate.StartInfo.UseShellExecute = True
                oProcUpdate.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                oProcUpdate.StartInfo.RedirectStandardOutput = False
            Else
                oProcUpdate.StartInfo.CreateNoWindow = True
                oProcUpdate.StartInfo.ErrorDialog = False
                oProcUpdate.StartInfo.UseShellExecute = False
                oProcUpdate.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                oProcUpdate.StartInfo.RedirectStandardOutput = True
            End If

            'Starts process
            oProcUpdate.Start()
            ' There is no timeout. The caller, including every error report, waits until the
            ' script ends.
            oProcUpdate.WaitForExit()
            oProcUpdate.Close()

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strProcessInfo)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strProcessInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes a file
    ''' </summary>
    ''' <param name="strPath">Path where the file will be</param>
    ''' <param name="strFile">File name</param>
    Public Sub DeleteFile(ByVal strPath As String, ByVal strFile As String)
        Dim strParameters As String
        strParameters = " using strPath '" & strPath & "', strFile '" & strFile & "'"
        Try
            'Verifies if file exists
            If File.Exists(strPath & strFile) = True Then
                'Deletes file
                File.Delete(strPath & strFile)
            End If

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch et As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & et.ToString & strParameters)
        End Try
    End Sub

    ''' <summary>
    ''' Moves a file to another folder
    ''' </summary>
    ''' <param name="strSourcePath">Source path</param>
    ''' <param name="strDestPath">Destination path</param>
    ''' <param name="strFile">File name</param>
    Public Sub MoveFile(ByVal strSourcePath As String, ByVal strDestPath As String, ByVal strFile As String)
        Dim strParameters As String

        strParameters = " using strSourcePath '" & strSourcePath & "', strDestPath '" & strDestPath & "', strFile '" & strFile & "'"
        Try
            'Verifies if file exists

            If File.Exists(strSourcePath & strFile) Then
                'Verifies destination path
                If Directory.Exists(strDestPath) Then
                    'Moves file
                    File.Move(strSourcePath & strFile, strDestPath & strFile)

                End If
            End If

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch et As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & et.ToString & strParameters)
        End Try
    End Sub

    ''' <summary>
    ''' Verifies if file exists or not
    ''' </summary>
    ''' <param name="strPath">Path where the file will be</param>
    ''' <param name="strFile">File name</param>
    ''' <returns>True if the file exists else returns False</returns>
    Public Function CheckIfFileExists(ByVal strPath As String, ByVal strFile As String) As Boolean
        Dim strParameters As String
        strParameters = " using strPath '" & strPath & "', strFile '" & strFile & "'"
        Try

            'Verifies if file exists
            CheckIfFileExists = File.Exists(strPath & strFile)

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch et As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & et.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Adds default value leading the string
    ''' </summary>
    ''' <param name="strValue">String to be padded</param>
    ''' <param name="iSize">Size of string</param>
    ''' <param name="strDefaultValue">Default Value</param>
    ''' <returns>String with default values</returns>
    Public Function PadString(ByVal strValue As String, ByVal iSize As Integer, ByVal strDefaultValue As String) As String
        Dim strParameters As String
        Dim iCount As Integer
        strParameters = " using strValue '" & strValue & "', iSize '" & iSize & "', strDefaultValue '" & strDefaultValue & "'"
        PadString = ""
        Try
            'Verifies strValue lengths
            PadString = strValue

            ' Prepends strDefaultValue until the length reaches iSize. For example, ("42", 5, "0")
            ' gives "00042". Values already iSize or longer come back unchanged.
            If Len(strValue) < iSize Then
                For iCount = 1 To iSize
                    PadString = strDefaultValue & PadString
                    If Len(PadString) = iSize Then
                        Exit For
                    End If
                Next
            End If

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch et As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & et.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Calculates the integer to string value
    ''' </summary>
    ''' <param name="iSeqID">Integer SequenceID</param>
    ''' <returns>String value of the Integer</returns>
    Public Function ConvertToString(ByVal iSeqID) As Object
        Dim strParameters As String
        strParameters = " using iSeqID '" & iSeqID & "'"
        ConvertToString = ""
        Try
            Dim iFirstLetter As Object
            ' Codes use 64 as the offset to "A". 1 gives "A", 26 gives "Z", 27 gives "AA", 52
            ' gives "AZ", and 53 gives "BA".
            iFirstLetter = Int((iSeqID - 1) / 26)

            If (iFirstLetter > 0) Then
                ConvertToString = Chr(iFirstLetter + 64) & Chr((iSeqID - (26 * iFirstLetter)) + 64)
            Else
                ConvertToString = Chr(iSeqID + 64)
            End If

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch et As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & et.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Verifies if the path name ends with a \
    ''' </summary>
    ''' <param name="strPath">Path</param>
    ''' <returns>Path with \ at the end of the line</returns>
    Public Function ReviewPathName(ByVal strPath As String) As String

        Dim strParameters As String

        'Saves strings parameters
        strParameters = " using strPath '" & strPath & "'"

        ReviewPathName = ""
        Try

            ' An empty path becomes "\". "C:\In" becomes "C:\In\".
            If Not (Right$(strPath, 1) = "\") Then
                ReviewPathName = strPath & "\"
            Else
                ReviewPathName = strPath
            End If

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch et As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & et.ToString & strParameters)
        End Try

    End Function

    ''' <summary>
    ''' Waits until a file can be accessed by the program
    ''' </summary>
    ''' <param name="strPath">Path where file should be located</param>
    ''' <param name="strFile">File name</param>
    Public Sub WaitFileBeUnlocked(ByVal strPath As String, ByVal strFile As String)
        Try
            ' Opening with FileShare.None succeeds only while no other handle is open on the file.
            Dim f As FileStream = File.Open(strPath & strFile, FileMode.Open, FileAccess.Read, FileShare.None)
            f.Close()

            If iDebug = 1 Then WriteTXTDebugFile("File '" & strPath & strFile & "' is not being used by another process")

        Catch e As Exception
            ' A missing file has nothing to wait for. Any other failure is treated as a lock: this
            ' line is written even when debug is off, and the method sleeps 2 seconds and calls
            ' itself, retrying until the open succeeds.
            If Not File.Exists(strPath & strFile) Then Exit Sub
            WriteTXTDebugFile("File '" & strPath & strFile & "' is being used by another process (wait 2 seconds before try again)")
            Threading.Thread.Sleep(2000)
            WaitFileBeUnlocked(strPath, strFile)
        End Try
    End Sub


End Module
