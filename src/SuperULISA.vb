' Runs a file relay: watchers and timers notice files in an incoming folder and a bidirectional
' folder, and ProcessFiles drains both. Each file is renamed with a time stamp, an original copy
' is kept, the file is optionally handed to an external script, and it is copied on to a
' destination or LIS export folder. StartExecution must run first. It loads settings, moves old
' logs aside, logs the configuration, runs the script's Startup step, creates the watchers, wires
' the three timers and drains whatever is already waiting. Watcher events and the force-execution
' tick all funnel into ProcessFiles, which locks the instance and silences the watchers while it
' works. Paths, 0/1 switches and intervals are read here but never assigned in this class.
Imports System.IO

Public Class SuperULISA
    ''' <summary>
    ''' Ticks at the force-execution interval and calls ExportBiDiFiles. StopWatchFolders and
    ''' StartWatchFolders leave it alone, so it keeps ticking while ProcessFiles drains the folders.
    ''' </summary>
    Dim TimerBiDirectional As New System.Timers.Timer
    ''' <summary>
    ''' Runs the script's GetData step. StartExecution enables it from iGetData, and its interval is
    ''' in milliseconds, as WriteConfiguration's division by 60000 shows.
    ''' </summary>
    Dim TimerGetData As New System.Timers.Timer
    ''' <summary>
    ''' Calls ProcessFiles on every tick. This catches files that raised no handled watcher event,
    ''' such as one landing after ProcessFiles last checked the folders but before it turned the
    ''' watchers back on.
    ''' </summary>
    Dim TimerForceExecution As New System.Timers.Timer

    ''' <summary>
    ''' Created by InComingFiles on the incoming folder; its Created and Renamed events both start a
    ''' drain.
    ''' </summary>
    Dim watchfolder As System.IO.FileSystemWatcher
    ''' <summary>
    ''' Created by PosUpdates on the destination folder; only its Deleted event is handled.
    ''' </summary>
    Dim watchfolderprocessed As System.IO.FileSystemWatcher
    ''' <summary>
    ''' Created by BidirectionalFiles only when iExportBidi is 1, so it can stay Nothing; the start
    ''' and stop helpers check for that.
    ''' </summary>
    Dim watchbidirectionalfolder As System.IO.FileSystemWatcher
    ''' <summary>
    ''' Set to True by StopExecution and never cleared in this class, so once stopped, later
    ''' ProcessFiles passes leave the watchers and timers off.
    ''' </summary>
    Dim bStopped As Boolean

    ''' <summary>
    ''' ProcessFiles calls this before draining so that its own copies and deletes in the watched
    ''' folders raise no events. Such events would only queue more drains behind the lock.
    ''' </summary>
    Private Sub StopWatchFolders()
        Dim strWatcher As String = ""
        Try
            ' Each Nothing check allows for a watcher that was never created, such as the
            ' bidirectional one when iExportBidi is not 1, or all of them if StopExecution runs
            ' before StartExecution.
            If Not watchfolder Is Nothing Then
                watchfolder.EnableRaisingEvents = False
            End If
            If Not watchfolderprocessed Is Nothing Then
                watchfolderprocessed.EnableRaisingEvents = False
            End If
            If Not watchbidirectionalfolder Is Nothing Then
                watchbidirectionalfolder.EnableRaisingEvents = False
            End If
            If Not TimerGetData Is Nothing Then
                ' Setting Enabled to False already stops a System.Timers.Timer, so this pair acts
                ' as one step.
                TimerGetData.Enabled = False
                TimerGetData.Stop()
            End If
            If Not TimerForceExecution Is Nothing Then
                TimerForceExecution.Enabled = False
                TimerForceExecution.Stop()
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strWatcher)
        End Try
    End Sub
    ''' <summary>
    ''' Reverses StopWatchFolders for the same three watchers and two timers. It is called from the
    ''' Finally block of ProcessFiles only while bStopped is False. Watchers report only changes
    ''' made after EnableRaisingEvents turns on again.
    ''' </summary>
    Private Sub StartWatchFolders()
        Dim strWatcher As String = ""
        Try
            If Not watchfolder Is Nothing Then
                watchfolder.EnableRaisingEvents = True
            End If
            If Not watchfolderprocessed Is Nothing Then
                watchfolderprocessed.EnableRaisingEvents = True
            End If
            If Not watchbidirectionalfolder Is Nothing Then
                watchbidirectionalfolder.EnableRaisingEvents = True
            End If
            If Not TimerGetData Is Nothing Then
                TimerGetData.Enabled = True
                TimerGetData.Start()
            End If
            If Not TimerForceExecution Is Nothing Then
                TimerForceExecution.Enabled = True
                TimerForceExecution.Start()
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strWatcher)
        End Try
    End Sub
    ''' <summary>
    ''' Brings the service up in a fixed order. Settings load first because every later step reads
    ''' them, and old logs are moved aside before the configuration is written. The script's Startup
    ''' step runs before any watcher exists. The closing ProcessFiles call drains files that were
    ''' already waiting, since watchers report only new events. One Try covers every step, so an
    ''' exception in any of them skips all the steps after it, timers included.
    ''' </summary>
    Public Sub StartExecution()
        Dim strProcedure As String = ""
        Try
            InitializeVariables()
            BackupLogFiles()
            WriteConfiguration()
            ScriptStartup()
            InComingFiles()
            PosUpdates()
            ' Without bidi export the bidirectional watcher is never created and
            ' watchbidirectionalfolder stays Nothing.
            If iExportBidi = 1 Then
                BidirectionalFiles()
            End If
            ' AddHandler adds one more subscription on every call. StartExecution is therefore
            ' meant to run once per instance; a second call would make each tick run its handler
            ' twice.
            AddHandler TimerGetData.Elapsed, AddressOf TimerGetDataElapsed
            ' Interval is a Double in milliseconds and the setting is converted on assignment. A
            ' value of 300000 is five minutes, which is how WriteConfiguration reports it.
            TimerGetData.Interval = strIntervalGetData
            TimerGetData.Enabled = (iGetData = 1)
            AddHandler TimerForceExecution.Elapsed, AddressOf TimerForceExecutionElapsed
            TimerForceExecution.Interval = strIntervalForceExecution
            TimerForceExecution.Enabled = True
            AddHandler TimerBiDirectional.Elapsed, AddressOf TimerBiDirectionalElapsed
            ' The bidirectional export reuses the force-execution interval; this class reads no
            ' separate interval setting for it.
            TimerBiDirectional.Interval = strIntervalForceExecution
            TimerBiDirectional.Enabled = (iExportBidi = 1)
            ProcessFiles("Incoming")
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    Public Sub StopExecution()
        Dim strProcedure As String = ""
        Try
            ' StopWatchFolders leaves TimerBiDirectional running, so it is switched off separately
            ' here. A pass that is still running sees bStopped and leaves the watchers off.
            bStopped = True
            TimerBiDirectional.Enabled = False
            TimerGetData.Enabled = False
            StopWatchFolders()
            ' Runs the script's Stop step with the same five folder arguments as Startup. The
            ' watchers are already off at this point. This method takes no lock, so a drain that
            ' is already in progress can still be running.
            ScriptStop()
            ' Written whatever iDebug holds, unlike the per-procedure debug lines.
            WriteTXTDebugFile("Stopped execution")
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a banner of the active settings to the debug log. The message and filter sections,
    ''' from WriteMessageConfig and WriteFilterConfig, appear only when bidi export is on.
    ''' </summary>
    Private Sub WriteConfiguration()
        Dim strProcedure As String = ""
        Try
            WriteTXTDebugFile("==========================================================")
            WriteTXTDebugFile("Super Ulisa Configurations")
            WriteTXTDebugFile("==========================================================")
            WriteTXTDebugFile("Version " + My.Application.Info.Version.ToString)
            WriteTXTDebugFile("Read incoming files (" + strFileExtension + " extension) from " + strIncomingPath)
            WriteTXTDebugFile("Export bidirectional files to " + strExportToLISPath)
            ' The & operator turns the integer switch into text. With + and a non-numeric string,
            ' Visual Basic would try numeric addition instead.
            WriteTXTDebugFile("Pre-process incoming files is set to " & iPreProcess)
            If iExportBidi = 1 Then
                WriteTXTDebugFile("Pre-process bidirectional files is set to " & iPreProcessBidiFile)
            End If
            If iGetData = 1 Then
                ' The division is floating-point, so an interval of 90000 is logged as 1.5
                ' minutes.
                WriteTXTDebugFile("Get External data every " & (strIntervalGetData / 60000) & " minutes")
            End If
            WriteSuperUlisaConfig()
            WriteTXTDebugFile("==========================================================")
            If iExportBidi = 1 Then
                WriteTXTDebugFile("==========================================================")
                WriteTXTDebugFile("Messages configurations")
                WriteTXTDebugFile("==========================================================")
                WriteMessageConfig()
                WriteTXTDebugFile("==========================================================")
                WriteTXTDebugFile("==========================================================")
                WriteTXTDebugFile("Filter configurations")
                WriteTXTDebugFile("==========================================================")
                WriteFilterConfig()
                WriteTXTDebugFile("==========================================================")
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread on each TimerBiDirectional tick. It takes no lock, so
    ''' ExportBiDiFiles can run while ProcessFiles is draining.
    ''' </summary>
    Private Sub TimerBiDirectionalElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim strProcedure As String = ""
        Try
            ExportBiDiFiles()
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the GetData step on each tick without taking the ProcessFiles lock. ProcessFiles also
    ''' runs the same step at the end of each pass when iGetData is 1.
    ''' </summary>
    Private Sub TimerGetDataElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim strProcedure As String = ""
        Try
            ScriptGetData()
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Forces a drain of the incoming folder (and of the bidi folder when export is on) once per
    ''' interval, whether or not any watcher event arrived.
    ''' </summary>
    Private Sub TimerForceExecutionElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim strProcedure As String = ""
        Try
            WriteTXTDebugFile("Elapsed time, try to look for files...")
            ProcessFiles("Incoming")
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Mid drops the last character of strIncomingPath, so the setting must end with a separator:
    ''' C:\In\ becomes C:\In. The rest of the class relies on the same trailing separator when it
    ''' appends file names. An empty setting gives Mid a length of -1, which throws and is logged,
    ''' and leaves watchfolder created but not watching.
    ''' </summary>
    Private Sub InComingFiles()
        Dim strProcedure As String = ""
        Try
            watchfolder = New System.IO.FileSystemWatcher
            watchfolder.Path = Mid(strIncomingPath, 1, Len(strIncomingPath) - 1)
            ' Only names with the configured extension raise events, for example *.dat.
            watchfolder.Filter = "*." + strFileExtension
            ' DirectoryName, FileName and Attributes are combined into one mask, but only the
            ' Created and Renamed events are handled below.
            watchfolder.NotifyFilter = IO.NotifyFilters.DirectoryName
            watchfolder.NotifyFilter = watchfolder.NotifyFilter Or IO.NotifyFilters.FileName
            watchfolder.NotifyFilter = watchfolder.NotifyFilter Or IO.NotifyFilters.Attributes
            AddHandler watchfolder.Created, AddressOf logIncomingFileCreated
            AddHandler watchfolder.Renamed, AddressOf logIncomingFileRenamed
            watchfolder.EnableRaisingEvents = True
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Watches the destination folder where ProcessIncomingFile places its output, reacting only
    ''' when an *.xml file there is deleted. As in InComingFiles, Mid strips the trailing separator,
    ''' so strDestinationFolder must end with one.
    ''' </summary>
    Private Sub PosUpdates()
        Dim strProcedure As String = ""
        Try
            watchfolderprocessed = New System.IO.FileSystemWatcher
            watchfolderprocessed.Path = Mid(strDestinationFolder, 1, Len(strDestinationFolder) - 1)
            watchfolderprocessed.Filter = "*.xml"
            watchfolderprocessed.NotifyFilter = IO.NotifyFilters.DirectoryName
            watchfolderprocessed.NotifyFilter = watchfolderprocessed.NotifyFilter Or IO.NotifyFilters.FileName
            watchfolderprocessed.NotifyFilter = watchfolderprocessed.NotifyFilter Or IO.NotifyFilters.Attributes
            AddHandler watchfolderprocessed.Deleted, AddressOf logFileImported
            watchfolderprocessed.EnableRaisingEvents = True
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Watches strBiDiPath for new *.xml files and handles only Created. A file that arrives there
    ''' by being renamed raises Renamed instead and waits for the next forced pass.
    ''' </summary>
    Private Sub BidirectionalFiles()
        Dim strProcedure As String = ""
        Try
            watchbidirectionalfolder = New System.IO.FileSystemWatcher
            watchbidirectionalfolder.Path = Mid(strBiDiPath, 1, Len(strBiDiPath) - 1)
            watchbidirectionalfolder.Filter = "*.xml"
            watchbidirectionalfolder.NotifyFilter = IO.NotifyFilters.DirectoryName
            watchbidirectionalfolder.NotifyFilter = watchbidirectionalfolder.NotifyFilter Or IO.NotifyFilters.FileName
            watchbidirectionalfolder.NotifyFilter = watchbidirectionalfolder.NotifyFilter Or IO.NotifyFilters.Attributes
            AddHandler watchbidirectionalfolder.Created, AddressOf logBidirectionalFileCreated
            watchbidirectionalfolder.EnableRaisingEvents = True
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' The Exists check skips events whose file is already gone when the handler runs. ProcessFiles
    ''' drains the whole folder rather than e.FullPath alone, so a burst of events yields one pass
    ''' that takes every file. The passes that follow find nothing and only toggle the watchers.
    ''' </summary>
    Private Sub logIncomingFileCreated(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
        Dim strProcedure As String = ""
        Try
            If e.ChangeType = IO.WatcherChangeTypes.Created Then
                If System.IO.File.Exists(e.FullPath) Then
                    ProcessFiles("Incoming")
                End If
            End If
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Catches a file that takes on the watched extension by a rename; e.FullPath holds the new
    ''' name, and the drain again covers the whole folder.
    ''' </summary>
    Private Sub logIncomingFileRenamed(ByVal source As Object, ByVal e As System.IO.RenamedEventArgs)
        Dim strProcedure As String = ""
        Try
            If e.ChangeType = IO.WatcherChangeTypes.Renamed Then
                If System.IO.File.Exists(e.FullPath) Then
                    ProcessFiles("Incoming")
                End If
            End If
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub

    ''' <summary>
    ''' Logs the new file's name and drains with bidi files first. There is no Exists check here;
    ''' GetFileInfo only builds a FileInfo for the path, so a file that is already gone still has
    ''' its name logged.
    ''' </summary>
    Private Sub logBidirectionalFileCreated(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
        Dim strProcedure As String = ""
        Try
            If e.ChangeType = IO.WatcherChangeTypes.Created Then
                WriteTXTDebugFile("Bidirectional file created " + My.Computer.FileSystem.GetFileInfo(e.FullPath).Name)
                ProcessFiles("BiDi")
            End If
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Runs when an *.xml file disappears from the destination folder. With iUseTPID set it drains
    ''' again, and with iPosProcess set it passes the deleted path to ScriptPosProcess, which uses
    ''' only the name. Only the Deleted event is attached to this handler in this class.
    ''' </summary>
    Private Sub logFileImported(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
        Dim strProcedure As String = ""
        Try
            If e.ChangeType = IO.WatcherChangeTypes.Deleted Or e.ChangeType = IO.WatcherChangeTypes.Renamed Then
                If iUseTPID = 1 Then
                    ProcessFiles("Incoming")
                End If
                If iPosProcess = 1 Then
                    ScriptPosProcess(e.FullPath)
                End If
            End If
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Splits the path into folder and name and calls the script's ProcessBidiFile step with both
    ''' quoted. For C:\Bidi\a.xml the call is ProcessBidiFile "C:\Bidi\" "a.xml", and the folder
    ''' keeps its trailing separator because only the name is removed. ProcessOutcomingFile calls it
    ''' while the input still has its original name.
    ''' </summary>
    Private Sub ScriptBidirectionalFileCreated(ByVal strFilePath As String)
        Dim strProcedure As String = " using strFilePath '" + strFilePath + "'"
        Dim strFile As String
        Dim strPath As String
        Try
            strFile = My.Computer.FileSystem.GetFileInfo(strFilePath).Name
            strPath = Replace(strFilePath, strFile, "")
            ExecuteScript(strSuperULISAPath + strSuperULISAScriptFile, "ProcessBidiFile """ + strPath + """ """ + strFile + """")
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Calls the Posprocess step with strIncomingPRCPath and the bare file name. The file deleted
    ''' from the destination and the copy ProcessIncomingFile left in the PRC folder share one name,
    ''' so the script can find that copy. Such a copy exists only when iPreProcess was 1.
    ''' </summary>
    Private Sub ScriptPosProcess(ByVal strFilePath As String)
        Dim strProcedure As String = " using strFilePath '" + strFilePath + "'"
        Dim strFile As String

        Try
            strFile = My.Computer.FileSystem.GetFileInfo(strFilePath).Name
            ExecuteScript(strSuperULISAPath + strSuperULISAScriptFile, "Posprocess """ + strIncomingPRCPath + """ """ + strFile + """")
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Passes five folders in a fixed order: strIncomingPath, strToDakoLinkPath,
    ''' strFromDakoLinkPath, strToTPIDPath, strFromTPIDPath. ScriptStop and ScriptGetData use the
    ''' same list.
    ''' </summary>
    Private Sub ScriptStartup()
        Dim strProcedure As String = ""
        Try
            ExecuteScript(strSuperULISAPath + strSuperULISAScriptFile, "Startup """ + strIncomingPath + """ """ + strToDakoLinkPath + """ """ + strFromDakoLinkPath + """ """ + strToTPIDPath + """ """ + strFromTPIDPath + """")
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    Private Sub ScriptStop()
        Dim strProcedure As String = ""
        Try
            ExecuteScript(strSuperULISAPath + strSuperULISAScriptFile, "Stop """ + strIncomingPath + """ """ + strToDakoLinkPath + """ """ + strFromDakoLinkPath + """ """ + strToTPIDPath + """ """ + strFromTPIDPath + """")
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub

    ''' <summary>
    ''' Takes one incoming file through these steps: keep a stamped original, optionally run
    ''' Preprocess, rename the input in place, record it when iUseTPID is 1, and copy it to the PRC
    ''' folder when preprocessing. The file then goes to strDestinationFolder unless both
    ''' iSuperULISAAddRecord and iUseTPID are 1. A run without errors ends with neither the input
    ''' nor its renamed copy in the incoming folder, and that is what lets the ProcessFiles loop
    ''' finish.
    ''' </summary>
    Private Sub ProcessIncomingFile(ByVal strFilePath As String)
        Dim strProcedure As String = " using strFilePath '" + strFilePath + "'"
        Dim strExtension As String
        Dim strFile As String
        Dim strFileToMove As String
        Dim strPath As String
        Dim strFileProcessed As String

        Try
            ' For C:\In\order.dat, strFile is order.dat, strExtension is .dat and strPath is
            ' C:\In\, keeping the separator.
            strFile = My.Computer.FileSystem.GetFileInfo(strFilePath).Name
            strExtension = My.Computer.FileSystem.GetFileInfo(strFilePath).Extension
            strPath = Replace(strFilePath, strFile, "")
            WriteTXTDebugFile("==========================================================")
            WriteTXTDebugFile("Processing incoming file " + strFilePath)
            'Caso uk, muda o nome do fichero de input para Input-Original-DataHora do original
            strFileToMove = Replace(UCase(strFile), UCase(strExtension), "") + "-" + Now.ToString("yyyyMMddhhmmss") + strExtension
            ' The stamped name upper-cases everything but the extension, so order.dat becomes
            ' ORDER-yyyyMMddhhmmss.dat. Two files of the same name within one second get one
            ' stamped name, and the copy below overwrites the first.
            If Not IO.Directory.Exists(strIncomingOriginalPath) Then
                IO.Directory.CreateDirectory(strIncomingOriginalPath)
            End If

            If IO.File.Exists(strPath + strFile) Then
                ' The short pause gives a writer time to finish before the copy is taken.
                System.Threading.Thread.Sleep(200)
                IO.File.Copy(strPath + strFile, strIncomingOriginalPath + strFileToMove, True)
            End If

            'Preprocessing
            If iPreProcess = 1 Then
                'Preprocessing da informação e alteração da extensão .tmp
                strFileProcessed = "processed-" + Replace(UCase(strFile), UCase(strExtension), ".tmp")
                ' The script gets the folder, the input name, the .tmp output name
                ' processed-ORDER.tmp and the destination folder, and runs while the input is
                ' still in place.
                ExecuteScript(strSuperULISAPath + strSuperULISAScriptFile, "Preprocess """ + strPath + """ """ + strFile + """ """ + strFileProcessed + """ """ + strDestinationFolder + """")
                'Copy do ficheiro processado para outro nome
                strFileProcessed = "processed-" + Replace(UCase(strFile), UCase(strExtension), "") + "-" + Now.ToString("yyyyMMddhhmmss") + strExtension
            Else
                ' Without preprocessing the renamed copy carries only the stamp,
                ' ORDER-yyyyMMddhhmmss.dat; with preprocessing it is the same name with a
                ' processed- prefix.
                strFileProcessed = Replace(UCase(strFile), UCase(strExtension), "") + "-" + Now.ToString("yyyyMMddhhmmss") + strExtension
            End If

            'Copy do ficheiro de input original para um ficheiro sem ser preprocessed
            If IO.File.Exists(strPath + strFile) Then
                ' The new name still ends in the watched extension and sits in the incoming
                ' folder, so it matches the ProcessFiles loop until a later step removes it.
                ' Deleting the input here keeps the same file from being taken again on the next
                ' pass.
                If IO.File.Exists(strPath + strFile) Then
                    IO.File.Copy(strPath + strFile, strPath + strFileProcessed, True)
                    IO.File.Delete(strPath + strFile)
                End If
            End If

            'Caso UseTPID está actvo, inserir informação no SQL para ficar pendente de actualização
            If iUseTPID = 1 Then
                ' ParseXMLIncomingFile reads the renamed copy while it is still in the incoming
                ' folder.
                ParseXMLIncomingFile(strPath + strFileProcessed)
            End If

            'Criar pasta de envio para o pre process
            If Not IO.Directory.Exists(strIncomingPRCPath) Then
                IO.Directory.CreateDirectory(strIncomingPRCPath)
            End If

            'Copiar ficheiro preprocessed para pasta prc, caso tenha de haver pos-process ou espere resposta
            If IO.File.Exists(strPath + strFileProcessed) And iPreProcess = 1 Then
                ' Only preprocessed runs leave a copy in strIncomingPRCPath, under the same name
                ' that ScriptPosProcess later receives.
                IO.File.Copy(strPath + strFileProcessed, strIncomingPRCPath + strFileProcessed, True)
            End If

            'iSuperULISAAddRecord é = 0 ou useTPID esta desligado, passar o ficheiro directamente para o destino
            If iSuperULISAAddRecord = 0 Or iUseTPID = 0 Then
                If IO.File.Exists(strPath + strFileProcessed) Then
                    ' The file reaches the destination under this same name, and logFileImported
                    ' sees that name when the file is later deleted there.
                    IO.File.Copy(strPath + strFileProcessed, strDestinationFolder + strFileProcessed, True)
                    IO.File.Delete(strPath + strFileProcessed)
                End If
            End If

            'Confirmar que ficheiro preprocessed foi movido para destino, caso contrario apagar o ficheiro
            If IO.File.Exists(strPath + strFileProcessed) Then
                ' The copy is still here when both iSuperULISAAddRecord and iUseTPID are 1, after
                ' it was parsed and, with preprocessing on, copied to PRC.
                IO.File.Delete(strPath + strFileProcessed)
            End If

            WriteTXTDebugFile("Processed incoming file " + strFile + " (renamed to " + strFileProcessed + ")")
            WriteTXTDebugFile("==========================================================")
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub

    ''' <summary>
    ''' Handles one bidirectional file along the same lines: a stamped original goes to
    ''' strOutcomingOriginalPath, the ProcessBidiFile step runs if enabled, the file is renamed in
    ''' place and copied to PRC when preprocessing. It is then exported to strExportToLISPath unless
    ''' CheckIfTPIDSlideStatusFinished returns True. The stamped and prefixed names still end in
    ''' .xml and stay in strBiDiPath until the end, so the final delete keeps them out of the next
    ''' drain.
    ''' </summary>
    Private Sub ProcessOutcomingFile(ByVal strFilePath As String)
        Dim strProcedure As String = " using strFilePath '" + strFilePath + "'"
        Dim strExtension As String
        Dim strFile As String
        Dim strFileToMove As String
        Dim strPath As String
        Dim strFileProcessed As String

        Try
            ' For C:\Bidi\result.xml, strFile is result.xml, strPath is C:\Bidi\ and the stamped
            ' name is RESULT-yyyyMMddhhmmss.xml, with .xml written in lower case whatever the
            ' input used.
            strFile = My.Computer.FileSystem.GetFileInfo(strFilePath).Name
            strExtension = My.Computer.FileSystem.GetFileInfo(strFilePath).Extension
            strPath = Replace(strFilePath, strFile, "")
            WriteTXTDebugFile("==========================================================")
            WriteTXTDebugFile("Processing Bidi file " + strFilePath)
            'Ao ficheiro de outcoming a informação de data e hora
            strFileToMove = Replace(UCase(strFile), ".XML", "") + "-" + Now.ToString("yyyyMMddhhmmss") + ".xml"
            'Caso nao exista pasta para os ficheiros originais, criar
            If Not IO.Directory.Exists(strOutcomingOriginalPath) Then
                IO.Directory.CreateDirectory(strOutcomingOriginalPath)
            End If

            'Copiar ficheiro original para pasta xxx-Original
            If IO.File.Exists(strPath + strFile) Then
                ' Waits longer than the incoming path does, then checks again in case the file was
                ' removed in the meantime.
                System.Threading.Thread.Sleep(500)
                If IO.File.Exists(strPath + strFile) Then
                    IO.File.Copy(strPath + strFile, strOutcomingOriginalPath + strFileToMove, True)
                End If
            End If

            If iPreProcessBidiFile = 1 Then
                strFileProcessed = "processed-" + Replace(UCase(strFile), strExtension, ".tmp")
                ' The script runs on the input under its original name, before the rename below.
                ScriptBidirectionalFileCreated(strPath + strFile)
                ' The name carried on is processed-RESULT-yyyyMMddhhmmss.xml; without
                ' preprocessing it is the stamped name alone.
                strFileProcessed = "processed-" + strFileToMove
            Else
                strFileProcessed = strFileToMove
            End If

            'Copiar ficheiro original para ficheiro processed para nao ser tratado duas vezes
            If IO.File.Exists(strPath + strFile) Then
                IO.File.Copy(strPath + strFile, strPath + strFileProcessed, True)
                IO.File.Delete(strPath + strFile)
            End If

            'Condiciona se a script de preprocessing deve passar o ficheiro processado para a pasta PRC de saída
            If Not IO.Directory.Exists(strOutcomingPRCPath) Then
                IO.Directory.CreateDirectory(strOutcomingPRCPath)
            End If

            If IO.File.Exists(strPath + strFileProcessed) And iPreProcessBidiFile = 1 Then
                If IO.File.Exists(strPath + strFileProcessed) Then
                    IO.File.Copy(strPath + strFileProcessed, strOutcomingPRCPath + strFileProcessed, True)
                End If
            End If

            'Condiciona se deve passar o ficheiro processado para os LIS ou nao
            If Not CheckIfTPIDSlideStatusFinished(strPath, strFileProcessed) Then
                If IO.File.Exists(strPath + strFileProcessed) Then
                    ' The export name drops the processed- prefix, so with or without
                    ' preprocessing the LIS folder receives RESULT-yyyyMMddhhmmss.xml.
                    IO.File.Copy(strPath + strFileProcessed, strExportToLISPath + Replace(strFileProcessed, "processed-", ""), True)
                    IO.File.Delete(strPath + strFileProcessed)
                End If
            End If

            ' When CheckIfTPIDSlideStatusFinished returns True nothing is exported, and the
            ' renamed copy is removed here after any PRC copy.
            If IO.File.Exists(strPath + strFileProcessed) Then
                IO.File.Delete(strPath + strFileProcessed)
            End If
            WriteTXTDebugFile("Processed Bidi file " + strFile + " (renamed to " + strFileProcessed + ")")
            WriteTXTDebugFile("==========================================================")
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Calls the GetData step with the same five folders as Startup. ProcessFiles runs it at the
    ''' end of a pass and then checks the folders again, so any matching file present at that point
    ''' starts another pass.
    ''' </summary>
    Private Sub ScriptGetData()
        Dim strProcedure As String = ""
        Try
            ExecuteScript(strSuperULISAPath + strSuperULISAScriptFile, "GetData """ + strIncomingPath + """ """ + strToDakoLinkPath + """ """ + strFromDakoLinkPath + """ """ + strToTPIDPath + """ """ + strFromTPIDPath + """")
            WriteTXTDebugFile("Getting External Data")
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Runs ProcessIncomingFile on each file whose name ends in the configured extension, compared
    ''' without regard to case. The count is held in a String and converted for the comparison with
    ''' 0, and + joins it into the log line as text.
    ''' </summary>
    Private Sub ProcessPendingIncomingFiles(ByVal strPath As String)
        Dim strProcedure As String = " using strPath '" + strPath + "'"
        Dim strNumberOfFiles As String
        Dim strFile As String
        Try
            strNumberOfFiles = My.Computer.FileSystem.GetFiles(strPath).Count
            If strNumberOfFiles > 0 Then
                WriteTXTDebugFile("==========================================================")
                WriteTXTDebugFile("Start executing pending " + strNumberOfFiles + " incoming files on " + strPath)
                ' GetFiles returns the list as it stands when called, so a file that arrives
                ' during the loop is picked up by the next pass of ProcessFiles.
                For Each strFile In My.Computer.FileSystem.GetFiles(strPath)
                    strFile = My.Computer.FileSystem.GetFileInfo(strFile).Name
                    ' With extension dat this compares the last four characters with .DAT, so
                    ' order.DAT and order.dat both match and order.bak does not.
                    If Right(UCase(strFile), Len(strFileExtension) + 1) = UCase("." + strFileExtension) Then
                        ' The path is rebuilt from strIncomingPath rather than strPath;
                        ' ProcessFiles passes strIncomingPath, so the two agree there.
                        ProcessIncomingFile(strIncomingPath + strFile)
                    End If
                Next strFile
                WriteTXTDebugFile("Ended executing pending incoming files on " + strPath)
                WriteTXTDebugFile("==========================================================")
            End If
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern for bidirectional files: names ending in .xml in any case, with the path built
    ''' from strPath itself.
    ''' </summary>
    Private Sub ProcessPendingBidiFiles(ByVal strPath As String)
        Dim strProcedure As String = " using strPath '" + strPath + "'"
        Dim iNumberOfFiles As Integer
        Dim strFile As String
        Try
            iNumberOfFiles = My.Computer.FileSystem.GetFiles(strPath).Count
            If iNumberOfFiles > 0 Then
                WriteTXTDebugFile("==========================================================")
                WriteTXTDebugFile("Start executing " & iNumberOfFiles & " pending bidi files on " + strPath)
                For Each strFile In My.Computer.FileSystem.GetFiles(strPath)
                    strFile = My.Computer.FileSystem.GetFileInfo(strFile).Name
                    If Right(UCase(strFile), 4) = ".XML" Then
                        ProcessOutcomingFile(strPath + strFile)
                    End If
                Next strFile
                WriteTXTDebugFile("Ended executing pending bidi files on " + strPath)
                WriteTXTDebugFile("==========================================================")
            End If
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Passes each .UPD file in the folder to ExecuteSQLStatementFromFile and deletes nothing
    ''' itself. The ProcessFiles loop never checks this folder, so .UPD files alone never keep a
    ''' drain running.
    ''' </summary>
    Private Sub ProcessPendingPosUpdateFiles(ByVal strPath As String)
        Dim strProcedure As String = " using strPath '" + strPath + "'"
        Dim iNumberOfFiles As Integer
        Dim strFile As String
        Try
            iNumberOfFiles = My.Computer.FileSystem.GetFiles(strPath).Count
            If iNumberOfFiles > 0 Then
                WriteTXTDebugFile("Start executing " & iNumberOfFiles & " pending pos update files on " + strPath)
                For Each strFile In My.Computer.FileSystem.GetFiles(strPath)
                    strFile = My.Computer.FileSystem.GetFileInfo(strFile).Name
                    If Right(UCase(strFile), 4) = ".UPD" Then
                        ExecuteSQLStatementFromFile(strPath + strFile)
                    End If
                Next strFile
                WriteTXTDebugFile("Ended executing pending pos update files on " + strPath)
            End If
            If iDebug = 1 Then
                WriteTXTDebugFile("Debug: Executed procedure '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "'" + strProcedure)
            End If
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
    ''' <summary>
    ''' Moves the previous debug and error logs from strSuperULISAPath into its Logs subfolder with
    ''' a time prefix, as in yyyyMMddhhmmss-SuperULISAError.log. It has no Try of its own, so a
    ''' failed move reaches the handler in StartExecution, which then skips the rest of startup.
    ''' </summary>
    Private Sub BackupLogFiles()
        Dim strLogFolder As String
        Dim strLogFile As String
        strLogFolder = strSuperULISAPath + "Logs\"
        If Not IO.Directory.Exists(strLogFolder) Then
            IO.Directory.CreateDirectory(strLogFolder)
        End If
        strLogFile = "SuperULISADebug.log"
        If IO.File.Exists(strSuperULISAPath + strLogFile) Then
            IO.File.Move(strSuperULISAPath + strLogFile, strLogFolder & Now.ToString("yyyyMMddhhmmss") & "-" & strLogFile)
        End If
        strLogFile = "SuperULISAError.log"
        If IO.File.Exists(strSuperULISAPath + strLogFile) Then
            IO.File.Move(strSuperULISAPath + strLogFile, strLogFolder & Now.ToString("yyyyMMddhhmmss") & "-" & strLogFile)
        End If
    End Sub
    ''' <summary>
    ''' Drains both watched folders until neither holds a matching file. Callers come from watcher
    ''' handlers and timer ticks on different threads, and SyncLock Me lets only one pass run at a
    ''' time. A caller that arrives during a pass waits, then usually finds the folders empty.
    ''' strType only sets the order within a pass: Incoming starts with .UPD and incoming files,
    ''' while any other value starts with bidi files.
    ''' </summary>
    Private Sub ProcessFiles(ByVal strType As String)
        Dim strProcedure As String = ""
        Try
            SyncLock Me
                'Parar a monitorização ao encontrar ficheiros
                StopWatchFolders()
                ' The loop ends only when the incoming folder holds no *.strFileExtension file and, with
                ' iExportBidi = 1, the bidi folder holds no *.xml file, so each pass must remove every
                ' matching file. If either folder is missing, GetFiles throws and the error is logged
                ' below.
                Try
                    ' Or evaluates both sides, and AndAlso keeps GetFiles off strBiDiPath unless
                    ' iExportBidi is 1, where a nonzero count converts to True. Each pass runs
                    ' every stage of its order even when only one folder has files.
                    Do While My.Computer.FileSystem.GetFiles(strIncomingPath, FileIO.SearchOption.SearchTopLevelOnly, "*." + strFileExtension).Count > 0 Or (iExportBidi = 1 AndAlso My.Computer.FileSystem.GetFiles(strBiDiPath, FileIO.SearchOption.SearchTopLevelOnly, "*.xml").Count)
                        If strType = "Incoming" Then
                            ' Pending .UPD statements are applied only when iSuperULISAAddRecord
                            ' is 0, in either order.
                            If iSuperULISAAddRecord = 0 Then
                                ProcessPendingPosUpdateFiles(strSQLUpdatePath)
                            End If
                            ProcessPendingIncomingFiles(strIncomingPath)
                            If iExportBidi = 1 Then
                                ProcessPendingBidiFiles(strBiDiPath)
                            End If
                            If iGetData = 1 Then
                                ScriptGetData()
                            End If
                        Else
                            If iExportBidi = 1 Then
                                ProcessPendingBidiFiles(strBiDiPath)
                            End If
                            If iSuperULISAAddRecord = 0 Then
                                ProcessPendingPosUpdateFiles(strSQLUpdatePath)
                            End If
                            ProcessPendingIncomingFiles(strIncomingPath)
                            If iGetData = 1 Then
                                ScriptGetData()
                            End If
                        End If
                    Loop
                Finally
                    ' Also reached after an exception, so the watchers and the two timers come back on
                    ' unless the service has stopped. Stopping and starting a System.Timers.Timer
                    ' restarts its interval, so each pass pushes the next GetData and force-execution
                    ' tick a full interval away.
                    If Not bStopped Then StartWatchFolders()
                End Try
            End SyncLock
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" + System.Reflection.MethodBase.GetCurrentMethod().Name + "': " + ex.ToString + strProcedure)
        End Try
    End Sub
End Class
