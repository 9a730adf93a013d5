Option Explicit On
Imports System.Text
Imports System.Data.SqlClient
Imports System.Xml

''' <summary>
''' Runs stored procedures and plain SQL statements against one SQL Server database to add, delete
''' and update case, specimen, block and slide records, print cassettes, export lists and load
''' configuration into globals. Most public methods follow the same path: OpenConnection, build
''' myCmd with named parameters or SQL text, execute it, read output parameters or reader rows, log
''' through WriteTXTDebugFile, then CloseConnection. State is shared through the myConn, myCmd and
''' myReader fields and through globals such as iDebug and the path variables. Exceptions are caught
''' inside each method and written to the error file, so callers see only a False or empty result,
''' or nothing at all for Subs.
''' </summary>
Module SQLModule

    ''' <summary>
    ''' These fields are shared by every method in the module, so one call must finish before the
    ''' next one starts. Each public method opens its own connection and closes it again at the end.
    ''' </summary>
    Private myConn As SqlConnection
    ''' <summary>
    ''' Holds the command built by the most recent call. Each method assigns a new command here
    ''' before using it, so parameters from an earlier call never carry over.
    ''' </summary>
    Private myCmd As SqlCommand
    ''' <summary>
    ''' Only the five methods that read rows assign this: SetTPIDPaths, SetBidiEnableConfig,
    ''' WriteSuperUlisaConfig, WriteMessageConfig and WriteFilterConfig. Each of them closes it
    ''' before CloseConnection on its normal path.
    ''' </summary>
    Private myReader As SqlDataReader
    ''' <summary>
    ''' Builds the connection string from the global database, server, user and password settings on
    ''' every open, so changes to those globals apply to the next call.
    ''' </summary>
    Private Sub OpenConnection()
        ' Stays empty in this routine, so its log lines end right after the quoted method name.
        Dim strDebugInfo As String = ""
        ' On failure this waits two seconds and tries again with no retry limit, so a caller does
        ' not get control back until the open succeeds.
        Do
            ' Every step of one attempt sits inside the Try, including the close of any earlier
            ' connection. A failure at any of them leads to the log entries, the pause and another
            ' pass.
            Try
                ' Closing first means the module holds at most one connection, because every method
                ' reuses the same myConn field.
                CloseConnection()
                ' Each global is joined in with its key and a semicolon. For example,
                ' strDatabaseName "LAB" and strServerName "SRV1" give "Initial Catalog=LAB;Data
                ' Source=SRV1;" followed by the User ID and Password entries. No value is quoted
                ' or checked here.
                myConn = New SqlConnection("Initial Catalog=" & strDatabaseName & ";" & _
                                           "Data Source=" & strServerName & ";" & _
                                           "User ID=" & strUserName & ";" & _
                                           "Password=" & strPassword & ";")
                ' If Open throws, myConn still refers to the unopened object. On the next pass
                ' CloseConnection closes and clears it before a new one is built, so a failed
                ' object is never reused.
                myConn.Open()
                If (iDebug = 1) Then
                    ' GetCurrentMethod.Name is resolved at run time to the routine that is
                    ' running, here OpenConnection. The same logging line therefore names the
                    ' right method in every routine it appears in.
                    WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
                End If
                ' Exit Sub is the only way out of the Do loop, and it is reached only after Open
                ' has succeeded and the optional trace line is written.
                Exit Sub
            Catch myException As Exception
                ' Each failed attempt adds a full exception entry. With the two-second pause, an
                ' outage of one minute writes at most about thirty entries, and fewer when Open
                ' itself waits before failing.
                WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
                ' This notice goes to the debug file whatever iDebug holds, unlike the trace line
                ' in the Try.
                WriteTXTDebugFile("Trying to re-open the connection after failure")
                ' Blocks the calling thread for 2000 ms before the next attempt. A caller such as
                ' DeleteSlide therefore waits inside its own Try until the database can be
                ' reached, instead of getting False back.
                System.Threading.Thread.Sleep(2000)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Does nothing when no connection is held, so it can be called before any open has happened.
    ''' Setting myConn to Nothing is what lets the next call's check skip the close.
    ''' </summary>
    Private Sub CloseConnection()

        Dim strDebugInfo As String = ""

        Try

            ' Not myConn Is Nothing is read as Not (myConn Is Nothing), so Close runs only when an
            ' object is held.
            If (Not myConn Is Nothing) Then
                ' If Close throws, the next line is skipped and myConn keeps its object. The catch
                ' logs the error, and the next OpenConnection tries the close again through its
                ' own call to this routine.
                myConn.Close()
                myConn = Nothing
            End If

            ' The trace line is written even when no connection was held and nothing was closed.
            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Runs sp_ExportMessages. No rows are read from the returned reader. The "Exporting" line is
    ''' written only after the call returns.
    ''' </summary>
    Public Sub ExportBiDiFiles()

        Dim strDebugInfo As String = ""

        Try

            ' OpenConnection returns only once the connection is open, so the command created next
            ' is bound to a live connection.
            OpenConnection()

            ' CreateCommand gives a text command already bound to myConn. The EXEC statement is
            ' therefore sent as plain SQL, not through CommandType.StoredProcedure as in the
            ' methods below.
            myCmd = myConn.CreateCommand
            myCmd.CommandText = "EXEC sp_ExportMessages"
            myCmd.ExecuteReader()

            ' If ExecuteReader throws, this close is skipped and the catch does not close either.
            ' The connection then stays open until the next OpenConnection closes it first.
            CloseConnection()

            WriteTXTDebugFile("Exporting Bidirectional files")

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            ' Every public method ends with a catch like this one. It logs the exception and the
            ' method's strDebugInfo, then lets execution continue after End Try without
            ' rethrowing. Callers learn of a failure only through a default return value or the
            ' error file.
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one slide, identified by its case, specimen, block and slide codes, through
    ''' sp_LISDeleteSlide. Returns True only when the procedure reports success.
    ''' </summary>
    Public Function DeleteSlide(ByVal strCaseID As String, ByVal strSpecimenID As String, ByVal strBlockID As String, ByVal strSlideID As String, ByVal strDeleteNotes As String) As Boolean

        ' Built before the Try so the catch can append it too. For example, slide "1", block "A",
        ' specimen "2" and case "C9" give " using slide ID '1', block ID 'A', specimen ID '2',
        ' case 'C9'".
        Dim strDebugInfo As String = " using slide ID '" & strSlideID & "', block ID '" & strBlockID & "', specimen ID '" & strSpecimenID & "', case '" & strCaseID & "'"

        ' Starts False so that any exception, which is caught and logged below, makes the function
        ' return False.
        DeleteSlide = False

        Try
            ' This call is inside the Try, but OpenConnection only returns after a successful
            ' open. A database outage therefore delays this function instead of making it return
            ' False.
            OpenConnection()

            ' Logged before the procedure runs. A debug file that shows this line without the
            ' "Deleting slide" line after it means the call raised.
            WriteTXTDebugFile("Delete slide from case " & strCaseID)

            ' With CommandType.StoredProcedure, SqlClient calls the procedure by name and binds
            ' parameters by name. The order of the Add calls below does not matter, but each name
            ' must match the procedure's parameter.
            myCmd = New SqlCommand("sp_LISDeleteSlide", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            ' AddWithValue infers NVarChar from each String value. Every code is sent exactly as
            ' the caller passed it, with no trimming or case change.
            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@SpecimenCode", strSpecimenID)
            myCmd.Parameters.AddWithValue("@BlockCode", strBlockID)
            myCmd.Parameters.AddWithValue("@SlideCode", strSlideID)
            ' The notes are sent even when empty. They are logged only when they are non-empty and
            ' the delete succeeded.
            myCmd.Parameters.AddWithValue("@DeleteNotes", strDeleteNotes)

            ' The procedure reports its outcome through @Success and @retMessage. The empty
            ' initial values only create the parameters; the type and direction set next make them
            ' outputs.
            myCmd.Parameters.AddWithValue("@Success", "")
            myCmd.Parameters("@Success").SqlDbType = SqlDbType.Int
            myCmd.Parameters("@Success").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@retMessage", "")
            myCmd.Parameters("@retMessage").SqlDbType = SqlDbType.VarChar
            ' A variable-length output parameter needs an explicit Size. A message longer than 100
            ' characters comes back cut to 100.
            myCmd.Parameters("@retMessage").Size = 100
            myCmd.Parameters("@retMessage").Direction = ParameterDirection.Output

            ' ExecuteNonQuery fills the output parameters once the procedure has finished. Their
            ' Value properties are read only after this line.
            myCmd.ExecuteNonQuery()

            WriteTXTDebugFile("Deleting slide from case " & strCaseID)

            WriteTXTDebugFile("Specimen ID -> " & strSpecimenID)
            WriteTXTDebugFile("Block ID -> " & strBlockID)
            WriteTXTDebugFile("Slide ID -> " & strSlideID)

            ' Value is an Object. Passing it to the logger here and comparing it with 1 below are
            ' both resolved at run time by Visual Basic's late-bound conversions.
            WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)

            ' Only a returned @Success of 1 counts as success, and the reason is logged only then.
            ' @retMessage is logged whatever the outcome.
            If (myCmd.Parameters("@Success").Value = 1) Then
                If (strDeleteNotes <> "") Then WriteTXTDebugFile("Reason -> " & strDeleteNotes)
                DeleteSlide = True
            Else
                ' Any @Success other than 1, such as 0 or 2, ends here and the function returns
                ' False.
                DeleteSlide = False
            End If

            ' Reached only when every step above succeeded. On an exception, control jumps past it
            ' to the catch.
            CloseConnection()

            ' With iDebug = 1 each method ends with a trace line. strDebugInfo appends the call's
            ' arguments to that line and to any error entry.
            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    Public Function DeleteBlock(ByVal strCaseID As String, ByVal strSpecimenID As String, ByVal strBlockID As String, ByVal strDeleteNotes As String) As Boolean

        ' The block, specimen and case codes go into strDebugInfo so they reach both the trace
        ' line and any error entry.
        Dim strDebugInfo As String = " using block ID '" & strBlockID & "', specimen ID '" & strSpecimenID & "', case '" & strCaseID & "'"

        DeleteBlock = False

        Try
            OpenConnection()

            ' Unlike DeleteSlide, nothing is written to the debug file before the procedure runs.
            ' A failed call here leaves only the error-file entry.
            myCmd = New SqlCommand("sp_LISDeleteBlock", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@SpecimenCode", strSpecimenID)
            myCmd.Parameters.AddWithValue("@BlockCode", strBlockID)
            ' The notes reach the procedure in every case, but the log shows them only on success.
            myCmd.Parameters.AddWithValue("@DeleteNotes", strDeleteNotes)

            myCmd.Parameters.AddWithValue("@Success", "")
            myCmd.Parameters("@Success").SqlDbType = SqlDbType.Int
            myCmd.Parameters("@Success").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@retMessage", "")
            myCmd.Parameters("@retMessage").SqlDbType = SqlDbType.VarChar
            myCmd.Parameters("@retMessage").Size = 100
            myCmd.Parameters("@retMessage").Direction = ParameterDirection.Output

            ' If the procedure raises, execution jumps to the catch, none of the log lines below
            ' are written, and DeleteBlock keeps the False set before the Try.
            myCmd.ExecuteNonQuery()

            WriteTXTDebugFile("Deleting block from case " & strCaseID)

            WriteTXTDebugFile("Specimen ID -> " & strSpecimenID)
            WriteTXTDebugFile("Block ID -> " & strBlockID)

            WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)

            ' Example: @Success 1 with strDeleteNotes "broken" writes "Reason -> broken" and
            ' returns True. @Success 0 writes only the returned message and returns False.
            If (myCmd.Parameters("@Success").Value = 1) Then
                If (strDeleteNotes <> "") Then WriteTXTDebugFile("Reason -> " & strDeleteNotes)
                DeleteBlock = True
            Else
                DeleteBlock = False
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    Public Function DeleteSpecimen(ByVal strCaseID As String, ByVal strSpecimenID As String, ByVal strDeleteNotes As String) As Boolean

        Dim strDebugInfo As String = " ' using specimen ID '" & strSpecimenID & "', case '" & strCaseID & "'"

        DeleteSpecimen = False

        Try
            OpenConnection()

            ' Uses the same output contract as the other delete methods: @Success as Int and
            ' @retMessage as VarChar of size 100, both read after the call.
            myCmd = New SqlCommand("sp_LISDeleteSpecimen", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@SpecimenCode", strSpecimenID)
            myCmd.Parameters.AddWithValue("@DeleteNotes", strDeleteNotes)

            myCmd.Parameters.AddWithValue("@Success", "")
            myCmd.Parameters("@Success").SqlDbType = SqlDbType.Int
            myCmd.Parameters("@Success").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@retMessage", "")
            myCmd.Parameters("@retMessage").SqlDbType = SqlDbType.VarChar
            myCmd.Parameters("@retMessage").Size = 100
            myCmd.Parameters("@retMessage").Direction = ParameterDirection.Output

            myCmd.ExecuteNonQuery()

            WriteTXTDebugFile("Deleting specimen from case " & strCaseID)

            WriteTXTDebugFile("Specimen ID -> " & strSpecimenID)
            ' Only the specimen code is logged in detail here, followed by the procedure's message
            ' whatever the outcome.
            WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)

            If (myCmd.Parameters("@Success").Value = 1) Then
                If (strDeleteNotes <> "") Then WriteTXTDebugFile("Reason -> " & strDeleteNotes)
                DeleteSpecimen = True
            Else
                DeleteSpecimen = False
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    Public Function DeleteCase(ByVal strCaseID As String, ByVal strDeleteNotes As String) As Boolean

        Dim strDebugInfo As String = " using case '" & strCaseID & "'"

        DeleteCase = False

        Try
            OpenConnection()

            ' The case code and the notes are the only inputs, so the procedure must find
            ' everything it removes from the case code alone.
            myCmd = New SqlCommand("sp_LISDeleteCase", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@DeleteNotes", strDeleteNotes)

            myCmd.Parameters.AddWithValue("@Success", "")
            myCmd.Parameters("@Success").SqlDbType = SqlDbType.Int
            myCmd.Parameters("@Success").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@retMessage", "")
            myCmd.Parameters("@retMessage").SqlDbType = SqlDbType.VarChar
            myCmd.Parameters("@retMessage").Size = 100
            myCmd.Parameters("@retMessage").Direction = ParameterDirection.Output

            myCmd.ExecuteNonQuery()

            ' Logged only after the procedure has returned, followed on the next line by its
            ' @retMessage.
            WriteTXTDebugFile("Deleting case " & strCaseID)

            WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)

            If (myCmd.Parameters("@Success").Value = 1) Then
                If (strDeleteNotes <> "") Then WriteTXTDebugFile("Reason -> " & strDeleteNotes)
                DeleteCase = True
            Else
                DeleteCase = False
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    ''' <summary>
    ''' Sends the status, location, date/time and notes for an item to sp_LISUpdateItemStatus. Empty
    ''' codes and values are passed as empty strings. The date/time goes as text and is not parsed
    ''' here.
    ''' </summary>
    Public Function UpdateStatus(ByVal strCaseID As String, ByVal strSpecimenID As String, ByVal strBlockID As String, _
    ByVal strSlideID As String, ByVal strStatus As String, ByVal strLocation As String, _
    ByVal strDateTime As String, ByVal strNotes As String) As Boolean

        Dim strDebugInfo As String = " using slide ID '" & strSlideID & "', block ID '" & strBlockID & "', specimen ID '" & strSpecimenID & "', case '" & strCaseID & "', strstatus '" & strStatus & "', strLocation '" & strLocation & "', strdatetime '"

        UpdateStatus = False

        Try
            OpenConnection()

            ' No output parameters are declared, so nothing the procedure reports back is read
            ' here.
            myCmd = New SqlCommand("sp_LISUpdateItemStatus", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            ' All eight values are sent on every call. An update for a case alone, for example,
            ' still passes empty specimen, block and slide codes.
            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@SpecimenCode", strSpecimenID)
            myCmd.Parameters.AddWithValue("@BlockCode", strBlockID)
            myCmd.Parameters.AddWithValue("@SlideCode", strSlideID)

            myCmd.Parameters.AddWithValue("@Status", strStatus)
            myCmd.Parameters.AddWithValue("@Location", strLocation)
            myCmd.Parameters.AddWithValue("@DateTime", strDateTime)
            myCmd.Parameters.AddWithValue("@Notes", strNotes)

            myCmd.ExecuteNonQuery()

            ' Only non-empty values are logged after this line. For example, status "Stained" with
            ' empty location, date and notes writes this case line, the ID lines that were given,
            ' and "Status -> Stained".
            WriteTXTDebugFile("Updated status on case " & strCaseID)

            If (strSpecimenID <> "") Then WriteTXTDebugFile("Specimen ID -> " & strSpecimenID)
            If (strBlockID <> "") Then WriteTXTDebugFile("Block ID -> " & strBlockID)
            If (strSlideID <> "") Then WriteTXTDebugFile("Slide ID -> " & strSlideID)

            If (strStatus <> "") Then WriteTXTDebugFile("Status -> " & strStatus)

            If (strLocation <> "") Then WriteTXTDebugFile("Location -> " & strLocation)

            If (strDateTime <> "") Then WriteTXTDebugFile("Date -> " & strDateTime)
            If (strNotes <> "") Then WriteTXTDebugFile("Comments -> " & strNotes)

            ' This procedure returns no success flag, so True only means it ran without raising an
            ' error.
            UpdateStatus = True

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    Public Function GetTPIDCode(ByVal strCaseID As String, ByVal strSpecimenID As String, ByVal strBlockID As String, _
                                ByVal strSlideID As String) As String

        Dim strDebugInfo As String = " using slide ID '" & strSlideID & "', block ID '" & strBlockID & "', specimen ID '" & strSpecimenID & "', case '" & strCaseID & "'"

        ' Starting with "" means an exception gives the caller an empty string. That is the same
        ' value as an empty code from the procedure, so the return value alone cannot tell the two
        ' apart.
        GetTPIDCode = ""

        Try
            OpenConnection()

            myCmd = New SqlCommand("sp_GetTPIDCode", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@SpecimenCode", strSpecimenID)
            myCmd.Parameters.AddWithValue("@BlockCode", strBlockID)
            myCmd.Parameters.AddWithValue("@SlideCode", strSlideID)

            myCmd.Parameters.AddWithValue("@Code", "")
            myCmd.Parameters("@Code").SqlDbType = SqlDbType.VarChar
            ' A code longer than 50 characters comes back cut to 50.
            myCmd.Parameters("@Code").Size = 50
            myCmd.Parameters("@Code").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@Type", "")
            myCmd.Parameters("@Type").SqlDbType = SqlDbType.VarChar
            myCmd.Parameters("@Type").Size = 50
            myCmd.Parameters("@Type").Direction = ParameterDirection.Output

            myCmd.ExecuteNonQuery()

            ' The Object in Value is converted to the String result at run time, only after
            ' ExecuteNonQuery has filled it.
            GetTPIDCode = myCmd.Parameters("@Code").Value

            ' An empty code is logged as a notice but returned normally; it is not treated as an
            ' error.
            If (GetTPIDCode = "") Then
                WriteTXTDebugFile("The TPID code is empty")
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    ''' <summary>
    ''' Asks sp_LISGetXMLList for a list as an XML fragment plus a target file name, then writes a
    ''' wrapped XML document to that file. Nothing is written when the returned file name is empty.
    ''' </summary>
    Public Sub GetXMLList(ByVal strListName As String)

        Dim strDebugInfo As String = " using list '" & strListName & "'"
        Dim strXml As String

        Try
            OpenConnection()

            myCmd = New SqlCommand("sp_LISGetXMLList", myConn)
            ' A stored-procedure command whose only input is the list name. The XML and the file
            ' name both come back as outputs.
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@ListName", strListName)

            ' Declared as SqlDbType.Xml output. The returned fragment is appended to the document
            ' below as text, without being parsed.
            myCmd.Parameters.AddWithValue("@retXML", "")
            myCmd.Parameters("@retXML").SqlDbType = SqlDbType.Xml
            myCmd.Parameters("@retXML").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@FileName", "")
            myCmd.Parameters("@FileName").SqlDbType = SqlDbType.VarChar
            ' A file name longer than 100 characters comes back cut to 100, and that cut name is
            ' what would be written to.
            myCmd.Parameters("@FileName").Size = 100
            myCmd.Parameters("@FileName").Direction = ParameterDirection.Output

            myCmd.ExecuteNonQuery()

            WriteTXTDebugFile("Getting list " & strListName)

            ' Len measures the returned name. A length of 0 skips the whole write, while any
            ' non-empty name, even one character, is used as it is.
            If (Len(myCmd.Parameters("@FileName").Value)) > 0 Then
                ' Wraps the fragment as an XML declaration with ISO-8859-1 encoding, then a ulisa
                ' root with version and source attributes, then a list element around the returned
                ' fragment. Chr(34) supplies the double quotes around the attribute values.
                strXml = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "ISO-8859-1" & Chr(34) & "?>"
                strXml = strXml & "<ulisa version=" & Chr(34) & "2" & Chr(34) & " source=" & Chr(34) & "DakoLink" & Chr(34) & ">"
                strXml = strXml & "<list>"
                ' The fragment is joined as text, so this code does not check that it is well
                ' formed. An empty fragment gives an empty list element, "<list></list>".
                strXml = strXml & myCmd.Parameters("@retXML").Value
                strXml = strXml & "</list>"
                strXml = strXml & "</ulisa>"
                ' WriteXMLListFile receives the finished document and the file name exactly as the
                ' procedure returned it, with no directory added here.
                WriteXMLListFile(strXml, myCmd.Parameters("@FileName").Value)
                WriteTXTDebugFile("Exported list values of " & strListName & " to " & myCmd.Parameters("@FileName").Value)
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the SQL statements queued for the given file, which is found by name in
    ''' strSQLUpdatePath with the .UPD extension. The queued file is then marked processed, as
    ''' described below.
    ''' </summary>
    Public Sub ExecuteSQLStatementFromFile(ByVal strFilePath As String)

        Dim strDebugInfo As String = " using strFilePath '" & strFilePath & "'"
        ' Filled by GetInfoFromTXTFile below. The loop runs its entries in index order, from 0 up
        ' to Count - 1.
        Dim arrStatements As ArrayList
        Dim bNewFile As Boolean
        Dim iModRows As Integer
        Dim strFileName As String
        Dim strNewFileName As String

        Try

            arrStatements = New ArrayList
            ' Example: strFilePath "C:\In\order12.xml" gives "ORDER12.XML" and then "ORDER12.UPD".
            ' Upper-casing first lets the ".XML" replace match the extension whatever its letter
            ' case.
            strFileName = UCase(My.Computer.FileSystem.GetFileInfo(strFilePath).Name)
            ' Replace changes every occurrence, so "A.XML.XML" becomes "A.UPD.UPD". A name without
            ' ".XML", such as "ORDER12.TXT", stays unchanged and is looked up under that name.
            strFileName = Replace(strFileName, ".XML", ".UPD")
            ' After this call, each entry in arrStatements is run below as its own command against
            ' the database.
            GetInfoFromTXTFile(strSQLUpdatePath, strFileName, arrStatements)

            ' Starts True and can only be cleared, never set back. One zero-row UPDATE anywhere in
            ' the list keeps the file from being renamed.
            bNewFile = True

            ' With an empty list no statement runs and bNewFile stays True, so the file is still
            ' renamed.
            For intCnt As Integer = 0 To arrStatements.Count - 1
                ' Each statement gets a fresh connection and no transaction is opened here. If a
                ' later statement fails, the earlier ones stay applied.
                OpenConnection()

                ' CreateCommand gives a text command, so each entry runs as raw SQL exactly as it
                ' was read from the file.
                myCmd = myConn.CreateCommand
                ' The ArrayList item is an Object, and assigning it to CommandText converts it to
                ' String at run time.
                myCmd.CommandText = arrStatements(intCnt)

                ' Example: "UPDATE Slides SET X = 1 WHERE ID = 5" that matches no row returns 0
                ' and, with the test below, clears bNewFile. An INSERT that adds one row returns 1
                ' and leaves it set.
                iModRows = myCmd.ExecuteNonQuery

                ' ExecuteNonQuery returns -1 for statements other than INSERT, UPDATE and DELETE.
                ' So only a zero-row result on a text containing "UPDATE" clears bNewFile. The
                ' test is a substring match on the whole upper-cased statement, so any text
                ' containing that word counts.
                If (iModRows = 0 And InStr(UCase(arrStatements(intCnt)), "UPDATE") > 0) Then
                    bNewFile = False
                End If

                ' Closed after each statement, so the loop opens and closes one connection per
                ' entry.
                CloseConnection()

                ' iModRows is logged as returned, so -1 appears here for statements that report no
                ' row count.
                If (iDebug = 1) Then WriteTXTDebugFile("Executed  '" & arrStatements(intCnt) & "' affecting " & iModRows & " lines")
            Next

            ' The .UPD file is renamed only when every UPDATE statement touched at least one row.
            ' Otherwise it stays under its .UPD name. If any statement throws, the catch also
            ' skips this step and the file is left as .UPD. strSQLUpdatePath is joined to the file
            ' name with no separator, so it must end with one.
            If System.IO.File.Exists(strSQLUpdatePath & strFileName) And bNewFile = True Then
                ' Example: "ORDER12.UPD" becomes "ORDER12.PRC" in the same strSQLUpdatePath
                ' directory.
                strNewFileName = Replace(strFileName, ".UPD", ".PRC")
                System.Threading.Thread.Sleep(200)
                ' Overwrite is True, so an existing .PRC file of the same name is replaced. The
                ' rename is done as a copy followed by a delete of the .UPD file.
                System.IO.File.Copy(strSQLUpdatePath & strFileName, strSQLUpdatePath & strNewFileName, True)
                System.IO.File.Delete(strSQLUpdatePath & strFileName)
                If (iDebug = 1) Then WriteTXTDebugFile("Renamed  '" & strSQLUpdatePath & strFileName & "' to '" & strSQLUpdatePath & strNewFileName & "'")
                ' Outside debug mode the .PRC copy is deleted straight away. A processed copy
                ' stays on disk only when iDebug = 1.
                If (iDebug = 0) Then
                    If System.IO.File.Exists(strSQLUpdatePath & strNewFileName) Then System.IO.File.Delete(strSQLUpdatePath & strNewFileName)
                End If
            End If

            ' Written whether or not the file was renamed, so this line alone does not show that
            ' every UPDATE touched a row.
            WriteTXTDebugFile("Executed update of file " & strFilePath)

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the four exchange directories from the Control row with ControlID = 1 into the global
    ''' path variables. If there is no such row, the globals keep their previous values.
    ''' </summary>
    Public Sub SetTPIDPaths()

        Dim strDebugInfo As String = ""
        Dim strSQL As String

        Try

            ' The four columns are read by position below, so their order in this SELECT must stay
            ' in step with the GetString indexes 0 to 3.
            strSQL = "SELECT ControlLISImportFromDirectory, ControlLISExportToDirectory, ControlDLImportFromDirectory, " _
            & "ControlDLExportToDirectory FROM Control WHERE ControlID = 1"

            OpenConnection()

            myCmd = myConn.CreateCommand
            myCmd.CommandText = strSQL

            ' The row is read through the shared myReader, which is closed before CloseConnection
            ' on the normal path.
            myReader = myCmd.ExecuteReader

            ' Column order decides where each value goes: the LIS import directory goes to
            ' strToTPIDPath, the LIS export directory to strFromTPIDPath, the DL import directory
            ' to strFromDakoLinkPath and the DL export directory to strToDakoLinkPath. GetString
            ' raises on a NULL column. The error is logged, the connection is closed, and the
            ' paths assigned after that column keep their old values.
            While myReader.Read()
                strToTPIDPath = myReader.GetString(0)
                strFromTPIDPath = myReader.GetString(1)
                strFromDakoLinkPath = myReader.GetString(2)
                strToDakoLinkPath = myReader.GetString(3)
            End While

            myReader.Close()

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
            ' This catch also closes the connection, so a failed read here does not leave myConn
            ' open for the next call.
            CloseConnection()
        End Try

    End Sub

    ''' <summary>
    ''' Sets iExportBidi from the 'Bidirectional Active' entry. ConfigValue is text converted with
    ''' CInt, so "1" gives 1. A non-numeric value raises and is logged, leaving iExportBidi
    ''' unchanged, as a missing row also does. If several rows match, the last one read wins.
    ''' </summary>
    Public Sub SetBidiEnableConfig()
        Dim strDebugInfo As String = ""
        Dim strSQL As String

        Try

            ' The key name is a literal in the SQL text. It must match the stored ConfigKeyName,
            ' with letter case decided by the database's collation.
            strSQL = "SELECT ConfigValue FROM SuperULISAConfig WHERE ConfigKeyName = 'Bidirectional Active'"

            OpenConnection()

            myCmd = myConn.CreateCommand
            myCmd.CommandText = strSQL

            myReader = myCmd.ExecuteReader

            While myReader.Read()
                ' Example: a stored ConfigValue of "0" sets iExportBidi to 0 and "1" sets it to 1.
                ' GetString requires ConfigValue to be a character column, and a NULL raises and
                ' goes to the catch.
                iExportBidi = CInt(myReader.GetString(0))
            End While

            ' If Read, GetString or CInt raises, this close and CloseConnection are both skipped,
            ' and the catch closes neither.
            myReader.Close()

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one row into LISMessages with the message, its type, a file name and a path, all
    ''' bound as parameters. Nothing is returned, so a failed insert shows only in the error file.
    ''' </summary>
    Public Sub InsertMessageInTable(ByVal strMessage As String, ByVal strMessageType As String, ByVal strFileName As String, ByVal strPath As String)

        Dim strDebugInfo As String = " using strMessage '" & strMessage & "', strMessageType '" & strMessageType & "', strfilename '" & strFileName & "', strpath '" & strPath & "'"

        Try

            OpenConnection()

            ' With no CommandType set, this is plain SQL text. The @ placeholders are filled from
            ' the parameters added below, so quotes inside strMessage or strPath need no escaping.
            myCmd = New SqlCommand("INSERT INTO LISMessages (Message, MessageType, FileName, Path) VALUES (@Message, @MessageType, @FileName, @Path)", myConn)

            myCmd.Parameters.AddWithValue("@Message", strMessage)
            myCmd.Parameters.AddWithValue("@MessageType", strMessageType)
            myCmd.Parameters.AddWithValue("@FileName", strFileName)
            myCmd.Parameters.AddWithValue("@Path", strPath)

            ' The row count from ExecuteNonQuery is not kept. A call that does not raise has run
            ' the single-row INSERT.
            myCmd.ExecuteNonQuery()

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Prints a cassette through sp_LISPrintBlock. No outcome is returned, so a failure shows only
    ''' as a logged exception.
    ''' </summary>
    Public Sub PrintCassette(ByVal strCaseID As String, ByVal strSpecimenID As String, ByVal strBlockID As String, _
                             ByVal strPrinter As String, ByVal strColor As String, ByVal strExitBin As String)

        Dim strDebugInfo As String = " using strCaseID '" & strCaseID & "', strSpecimenID '" & strSpecimenID & "', strBlockID '" & strBlockID & "', strPrinter '" & strPrinter & "', strColor '" & strColor & "'"

        Try

            OpenConnection()

            myCmd = New SqlCommand("sp_LISPrintBlock", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            ' Parameters are bound by name, so adding @ExitBin before @Color, in a different order
            ' from the signature, does not change which value each one receives.
            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@SpecimenCode", strSpecimenID)
            myCmd.Parameters.AddWithValue("@BlockCode", strBlockID)
            myCmd.Parameters.AddWithValue("@Printer", strPrinter)
            myCmd.Parameters.AddWithValue("@ExitBin", strExitBin)
            myCmd.Parameters.AddWithValue("@Color", strColor)

            myCmd.ExecuteNonQuery()

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Sub

    ''' <summary>
    ''' True means the procedure ran without raising an error; no outcome flag is read.
    ''' </summary>
    Public Function UpdateOperationStatus(ByVal strOperationID As String) As Boolean

        Dim strDebugInfo As String = " using strOperationID '" & strOperationID & "'"

        UpdateOperationStatus = False

        Try

            OpenConnection()

            ' Only the operation code is sent, and no output parameter is declared.
            myCmd = New SqlCommand("sp_LISUpdateOperation", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@OperationCode", strOperationID)

            myCmd.ExecuteNonQuery()

            UpdateOperationStatus = True

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    ''' <summary>
    ''' True means sp_LISSetCaseCompleted ran without raising an error; no outcome flag is read.
    ''' </summary>
    Public Function SetCaseCompleted(ByVal strCaseCode As String) As Boolean

        Dim strDebugInfo As String = " using strCaseCode '" & strCaseCode & "'"

        SetCaseCompleted = False

        Try

            OpenConnection()

            myCmd = New SqlCommand("sp_LISSetCaseCompleted", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            ' The case code is the only input, and no output parameter is declared.
            myCmd.Parameters.AddWithValue("@CaseCode", strCaseCode)

            myCmd.ExecuteNonQuery()

            SetCaseCompleted = True

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    ''' <summary>
    ''' Logs each configuration key with its value, except the two keys named in the NOT IN list,
    ''' which the query leaves out.
    ''' </summary>
    Public Sub WriteSuperUlisaConfig()

        Dim strDebugInfo As String = ""
        Dim strSQL As String

        Try

            ' The query has no ORDER BY, so the keys are logged in whatever order the server
            ' returns them.
            strSQL = "SELECT * FROM SuperULISAConfig WHERE ConfigKeyName NOT IN ('Export DakoLink','Export Files Start ID')"

            OpenConnection()

            myCmd = myConn.CreateCommand
            myCmd.CommandText = strSQL

            myReader = myCmd.ExecuteReader

            While myReader.Read()
                ' Columns are read by name from SELECT *. If ConfigKeyName or ConfigValue were
                ' missing from the table, this line would raise and the listing would stop at the
                ' first row.
                WriteTXTDebugFile(myReader("ConfigKeyName") & " set as " & myReader("ConfigValue"))
            End While

            myReader.Close()

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Logs the export setting of every message type per item type. ItemType is lower-cased only
    ''' for the log line.
    ''' </summary>
    Public Sub WriteMessageConfig()

        Dim strDebugInfo As String = ""
        Dim strSQL As String

        Try

            ' With no WHERE or ORDER BY, every row is logged in whatever order the server returns
            ' them.
            strSQL = "SELECT * FROM BidiMessageConfigurations"

            OpenConnection()

            myCmd = myConn.CreateCommand
            myCmd.CommandText = strSQL

            myReader = myCmd.ExecuteReader

            While myReader.Read()
                ' Example: MessageType "Status", ItemType "SLIDE" and MessageExport 1 give
                ' "Message type of 'Status' on slide is set to 1".
                WriteTXTDebugFile("Message type of '" & myReader("MessageType") & "' on " & LCase(myReader("ItemType")) & " is set to " & myReader("MessageExport"))
            End While

            myReader.Close()

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Logs every filter, ordered by filter type and then table name as the query sorts them.
    ''' </summary>
    Public Sub WriteFilterConfig()

        Dim strDebugInfo As String = ""
        Dim strSQL As String

        Try

            strSQL = "SELECT * FROM BiDiFilters ORDER BY FilterType, FilterTableName"

            OpenConnection()

            myCmd = myConn.CreateCommand
            myCmd.CommandText = strSQL

            myReader = myCmd.ExecuteReader

            ' The heading is written before any row is read, so it appears even when the table is
            ' empty.
            WriteTXTDebugFile("Filters")

            While myReader.Read()
                ' Example: FilterType "Stain", FilterTableName "Protocols" and Export 1 give "The
                ' Stain (Protocols) is set to 1".
                WriteTXTDebugFile("The " & myReader("FilterType") & " (" & myReader("FilterTableName") & ") is set to " & myReader("Export"))
            End While

            myReader.Close()

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Sub

    Public Function AddPatient(ByVal strPatCode As String, ByVal strFirstName As String, _
                               ByVal strMiddleName As String, ByVal strLastName As String) As Boolean

        Dim strDebugInfo As String = "with strPatCode = " & strPatCode & _
                                     ", strFirstName = " & strFirstName & _
                                     ", strMiddleName = " & strMiddleName & _
                                     ", strLastName = " & strLastName

        AddPatient = False

        Try

            OpenConnection()

            ' Logged before the procedure runs, so this line appears even when the call then
            ' raises.
            WriteTXTDebugFile("Adding patient " & strPatCode)

            myCmd = New SqlCommand("sp_LISAddPatient", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@PatCode", strPatCode)

            myCmd.Parameters.AddWithValue("@PatFirstName", strFirstName)
            myCmd.Parameters.AddWithValue("@PatMiddleName", strMiddleName)
            myCmd.Parameters.AddWithValue("@PatLastName", strLastName)

            ' Only non-empty name parts are logged, but all three are always sent, so an empty
            ' middle name reaches the procedure as an empty string.
            If (strFirstName <> "") Then WriteTXTDebugFile("First Name -> " & strFirstName)
            If (strMiddleName <> "") Then WriteTXTDebugFile("Middle Name -> " & strMiddleName)
            If (strLastName <> "") Then WriteTXTDebugFile("Last Name -> " & strLastName)


            myCmd.Parameters.AddWithValue("@Success", "")
            myCmd.Parameters("@Success").SqlDbType = SqlDbType.Int
            myCmd.Parameters("@Success").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@retMessage", "")
            myCmd.Parameters("@retMessage").SqlDbType = SqlDbType.VarChar
            myCmd.Parameters("@retMessage").Size = 100
            myCmd.Parameters("@retMessage").Direction = ParameterDirection.Output

            myCmd.ExecuteNonQuery()

            ' Both branches log @retMessage; only the return value differs, True for @Success = 1
            ' and False otherwise.
            If (myCmd.Parameters("@Success").Value = 1) Then
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
                AddPatient = True
            Else
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            ' The debug file gets a short notice here, and the full exception with the arguments
            ' goes to the error file.
            WriteTXTDebugFile("Error adding patient please check the error log")
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    Public Function AddCase(ByVal strCaseID As String, ByVal strShortText As String, ByVal strNotes As String, ByVal strExternalCode As String, ByVal strLISCode As String, _
    ByVal strPathologist As String, ByVal strPatCode As String, ByVal iTPIDAdded As String) As Boolean

        Dim strDebugInfo As String = "with strCaseID = " & strCaseID & _
                                     ", strShortText = " & strShortText & _
                                     ", strNotes = " & strNotes & _
                                     ", strExternalCode = " & strExternalCode & _
                                     ", strLISCode = " & strLISCode & _
                                     ", strPathologist = " & strPathologist & _
                                     ", strPatCode = " & strPatCode

        AddCase = False

        Try

            OpenConnection()

            ' Unlike the delete methods, this header and the detail lines below are written before
            ' ExecuteNonQuery. They therefore appear even if the procedure then raises.
            WriteTXTDebugFile("Processing case " & strCaseID)

            myCmd = New SqlCommand("sp_LISAddCase", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@ShortText", strShortText)
            myCmd.Parameters.AddWithValue("@ExternalCode", strExternalCode)
            myCmd.Parameters.AddWithValue("@LISCode", strLISCode)
            myCmd.Parameters.AddWithValue("@Notes", strNotes)
            myCmd.Parameters.AddWithValue("@PathologistName", strPathologist)
            myCmd.Parameters.AddWithValue("@PatCode", strPatCode)
            ' iTPIDAdded is declared As String, so AddWithValue sends it as NVarChar whatever text
            ' it holds.
            myCmd.Parameters.AddWithValue("@TPIDAdded", iTPIDAdded)

            If (strShortText <> "") Then WriteTXTDebugFile("ShortText -> " & strShortText)
            If (strExternalCode <> "") Then WriteTXTDebugFile("ExternalCode -> " & strExternalCode)
            If (strLISCode <> "") Then WriteTXTDebugFile("LIS Code -> " & strLISCode)
            If (strNotes <> "") Then WriteTXTDebugFile("Comments -> " & strNotes)
            If (strPathologist <> "") Then WriteTXTDebugFile("Pathologist -> " & strPathologist)
            If (strPatCode <> "") Then WriteTXTDebugFile("Patient ID -> " & strPatCode)

            myCmd.Parameters.AddWithValue("@Success", "")
            myCmd.Parameters("@Success").SqlDbType = SqlDbType.Int
            myCmd.Parameters("@Success").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@retMessage", "")
            myCmd.Parameters("@retMessage").SqlDbType = SqlDbType.VarChar
            myCmd.Parameters("@retMessage").Size = 100
            myCmd.Parameters("@retMessage").Direction = ParameterDirection.Output

            myCmd.ExecuteNonQuery()

            If (myCmd.Parameters("@Success").Value = 1) Then
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
                AddCase = True
            Else
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTDebugFile("Error adding case please check the error log")
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    Public Function AddSpecimen(ByVal strCaseID As String, ByVal strSpecimenID As String, ByVal strSpecimenType As String, ByVal strShortText As String, ByVal strNotes As String, _
    ByVal strExternalCode As String, ByVal strLISCode As String, ByVal iPrinted As Integer, ByVal iTPIDAdded As String) As Boolean

        Dim strDebugInfo As String = "with strCaseID = " & strCaseID & _
                                     ", strSpecimenID = " & strSpecimenID & _
                                     ", strShortText = " & strShortText & _
                                     ", strNotes = " & strNotes & _
                                     ", strExternalCode = " & strExternalCode & _
                                     ", strLISCode = " & strLISCode & _
                                     ", iPrinted = " & iPrinted & _
                                     ", strSpecimenType = " & strSpecimenType

        AddSpecimen = False

        Try

            OpenConnection()

            WriteTXTDebugFile("Adding specimen to case " & strCaseID)

            myCmd = New SqlCommand("sp_LISAddSpecimen", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@SpecimenCode", strSpecimenID)
            ' ReplaceSQLSpecialChars returns its input or "", so a specimen type of Nothing is
            ' sent as an empty string.
            myCmd.Parameters.AddWithValue("@SpecimenType", ReplaceSQLSpecialChars(strSpecimenType))
            myCmd.Parameters.AddWithValue("@ShortText", ReplaceSQLSpecialChars(strShortText))
            myCmd.Parameters.AddWithValue("@ExternalCode", strExternalCode)
            myCmd.Parameters.AddWithValue("@LISCode", strLISCode)
            myCmd.Parameters.AddWithValue("@Notes", ReplaceSQLSpecialChars(strNotes))
            ' iPrinted is an Integer, so AddWithValue binds it as Int. Any value is sent, but only
            ' exactly 1 writes the "Force to be printed" line below.
            myCmd.Parameters.AddWithValue("@Printed", iPrinted)
            myCmd.Parameters.AddWithValue("@TPIDAdded", iTPIDAdded)

            If (strSpecimenID <> "") Then WriteTXTDebugFile("Specimen ID -> " & strSpecimenID)
            If (strSpecimenType <> "") Then WriteTXTDebugFile("Specimen Type -> " & strSpecimenType)
            If (strShortText <> "") Then WriteTXTDebugFile("ShortText -> " & strShortText)
            If (strExternalCode <> "") Then WriteTXTDebugFile("ExternalCode -> " & strExternalCode)
            If (strLISCode <> "") Then WriteTXTDebugFile("LIS Code -> " & strLISCode)
            If (strNotes <> "") Then WriteTXTDebugFile("Comments -> " & strNotes)
            If (iPrinted = 1) Then WriteTXTDebugFile("Force to be printed ")

            myCmd.Parameters.AddWithValue("@Success", "")
            myCmd.Parameters("@Success").SqlDbType = SqlDbType.Int
            myCmd.Parameters("@Success").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@retMessage", "")
            myCmd.Parameters("@retMessage").SqlDbType = SqlDbType.VarChar
            myCmd.Parameters("@retMessage").Size = 100
            myCmd.Parameters("@retMessage").Direction = ParameterDirection.Output

            myCmd.ExecuteNonQuery()

            If (myCmd.Parameters("@Success").Value = 1) Then
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
                AddSpecimen = True
            Else
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTDebugFile("Error adding specimen please check the error log")
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    Public Function AddBlock(ByVal strCaseID As String, ByVal strSpecimenID As String, ByVal strBlockID As String, _
                             ByVal strShortText As String, ByVal strNotes As String, _
                             ByVal strExternalCode As String, ByVal strLISCode As String, ByVal iPrinted As Integer, _
                             ByVal strPrinter As String, ByVal strExitBin As String, ByVal strColor As String, ByVal iTPIDAdded As String) As Boolean

        Dim strDebugInfo As String = "with strCaseID = " & strCaseID & _
                                     ", strSpecimenID = " & strSpecimenID & _
                                     ", strBlockID = " & strBlockID & _
                                     ", strShortText = " & strShortText & _
                                     ", strNotes = " & strNotes & _
                                     ", strExternalCode = " & strExternalCode & _
                                     ", strLISCode = " & strLISCode & _
                                     ", iPrinted = " & iPrinted & _
                                     ", strPrinter = " & strPrinter & _
                                     ", strExitBin = " & strExitBin & _
                                     ", strColor = " & strColor

        AddBlock = False

        Try

            OpenConnection()

            WriteTXTDebugFile("Adding block to case " & strCaseID)

            myCmd = New SqlCommand("sp_LISAddBlock", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@SpecimenCode", strSpecimenID)
            myCmd.Parameters.AddWithValue("@BlockCode", strBlockID)
            ' Short text and notes pass through ReplaceSQLSpecialChars; the codes, printer, exit
            ' bin and colour go as given.
            myCmd.Parameters.AddWithValue("@ShortText", ReplaceSQLSpecialChars(strShortText))
            myCmd.Parameters.AddWithValue("@ExternalCode", strExternalCode)
            myCmd.Parameters.AddWithValue("@LISCode", strLISCode)
            myCmd.Parameters.AddWithValue("@Notes", ReplaceSQLSpecialChars(strNotes))
            myCmd.Parameters.AddWithValue("@Printed", iPrinted)
            myCmd.Parameters.AddWithValue("@Printer", strPrinter)
            myCmd.Parameters.AddWithValue("@ExitBin", strExitBin)
            myCmd.Parameters.AddWithValue("@Color", strColor)
            myCmd.Parameters.AddWithValue("@TPIDAdded", iTPIDAdded)


            If (strSpecimenID <> "") Then WriteTXTDebugFile("Specimen ID -> " & strSpecimenID)
            If (strBlockID <> "") Then WriteTXTDebugFile("Block ID -> " & strBlockID)
            If (strShortText <> "") Then WriteTXTDebugFile("ShortText -> " & strShortText)
            If (strExternalCode <> "") Then WriteTXTDebugFile("ExternalCode -> " & strExternalCode)
            If (strLISCode <> "") Then WriteTXTDebugFile("LIS Code -> " & strLISCode)
            If (strNotes <> "") Then WriteTXTDebugFile("Comments -> " & strNotes)
            If (iPrinted = 1) Then WriteTXTDebugFile("Force to be printed ")
            ' A non-empty printer name is logged as an automatic print request; the same value is
            ' sent as @Printer above.
            If (strPrinter <> "") Then WriteTXTDebugFile("Auto print block using " & strPrinter)
            If (strExitBin <> "") Then WriteTXTDebugFile("Exit Bin -> " & strExitBin)
            If (strColor <> "") Then WriteTXTDebugFile("Color -> " & strColor)

            myCmd.Parameters.AddWithValue("@Success", "")
            myCmd.Parameters("@Success").SqlDbType = SqlDbType.Int
            myCmd.Parameters("@Success").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@retMessage", "")
            myCmd.Parameters("@retMessage").SqlDbType = SqlDbType.VarChar
            myCmd.Parameters("@retMessage").Size = 100
            myCmd.Parameters("@retMessage").Direction = ParameterDirection.Output

            myCmd.ExecuteNonQuery()

            If (myCmd.Parameters("@Success").Value = 1) Then
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
                AddBlock = True
            Else
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTDebugFile("Error adding block please check the error log")
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    Public Function AddSlide(ByVal strCaseID As String, ByVal strSpecimenID As String, ByVal strBlockID As String, _
                              ByVal strSlideID As String, ByVal strProtocol As String, ByVal strShortText As String, _
                              ByVal strNotes As String, ByVal strExternalCode As String, ByVal strLISCode As String, _
                              ByVal iPrinted As Integer, ByVal iTPIDAdded As String) As Boolean

        Dim strDebugInfo As String = "with strCaseID = " & strCaseID & _
                                     ", strSpecimenID = " & strSpecimenID & _
                                     ", strBlockID = " & strBlockID & _
                                     ", strSlideID = " & strSlideID & _
                                     ", strShortText = " & strShortText & _
                                     ", strNotes = " & strNotes & _
                                     ", strExternalCode = " & strExternalCode & _
                                     ", strLISCode = " & strLISCode & _
                                     ", iPrinted = " & iPrinted & _
                                     ", strProtocol = " & strProtocol

        AddSlide = False

        Try

            OpenConnection()

            WriteTXTDebugFile("Adding slide to case " & strCaseID)

            myCmd = New SqlCommand("sp_LISAddSlide", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            myCmd.Parameters.AddWithValue("@CaseCode", strCaseID)
            myCmd.Parameters.AddWithValue("@SpecimenCode", strSpecimenID)
            myCmd.Parameters.AddWithValue("@BlockCode", strBlockID)
            myCmd.Parameters.AddWithValue("@SlideCode", strSlideID)
            ' Protocol name and notes go through ReplaceSQLSpecialChars, while the short text on
            ' the next line is sent as given.
            myCmd.Parameters.AddWithValue("@ProtocolName", ReplaceSQLSpecialChars(strProtocol))
            myCmd.Parameters.AddWithValue("@ShortText", strShortText)
            myCmd.Parameters.AddWithValue("@ExternalCode", strExternalCode)
            myCmd.Parameters.AddWithValue("@LISCode", strLISCode)
            myCmd.Parameters.AddWithValue("@Notes", ReplaceSQLSpecialChars(strNotes))
            myCmd.Parameters.AddWithValue("@Printed", iPrinted)
            myCmd.Parameters.AddWithValue("@TPIDAdded", iTPIDAdded)


            If (strSpecimenID <> "") Then WriteTXTDebugFile("Specimen ID -> " & strSpecimenID)
            If (strBlockID <> "") Then WriteTXTDebugFile("Block ID -> " & strBlockID)
            If (strSlideID <> "") Then WriteTXTDebugFile("Slide ID -> " & strSlideID)
            If (strProtocol <> "") Then WriteTXTDebugFile("Protocol -> " & strProtocol)
            If (strShortText <> "") Then WriteTXTDebugFile("ShortText -> " & strShortText)
            If (strExternalCode <> "") Then WriteTXTDebugFile("ExternalCode -> " & strExternalCode)
            If (strLISCode <> "") Then WriteTXTDebugFile("LIS Code -> " & strLISCode)
            If (strNotes <> "") Then WriteTXTDebugFile("Comments -> " & strNotes)
            If (iPrinted = 1) Then WriteTXTDebugFile("Force to be printed ")

            myCmd.Parameters.AddWithValue("@Success", "")
            myCmd.Parameters("@Success").SqlDbType = SqlDbType.Int
            myCmd.Parameters("@Success").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@retMessage", "")
            myCmd.Parameters("@retMessage").SqlDbType = SqlDbType.VarChar
            myCmd.Parameters("@retMessage").Size = 100
            myCmd.Parameters("@retMessage").Direction = ParameterDirection.Output

            myCmd.ExecuteNonQuery()

            If (myCmd.Parameters("@Success").Value = 1) Then
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
                AddSlide = True
            Else
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTDebugFile("Error adding slide please check the error log")
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    ''' <summary>
    ''' Returns the input unchanged, or "" when it is empty. Nothing compares equal to "" in Visual
    ''' Basic, so a Nothing argument also comes back as "". Parameters filled from this function are
    ''' therefore never Nothing.
    ''' </summary>
    Private Function ReplaceSQLSpecialChars(ByVal strString As String) As String

        Dim strDebugInfo As String = ""

        ' Starting with "" means the function can return only the original text or an empty
        ' string.
        ReplaceSQLSpecialChars = ""

        Try
            ' Example: "abc" comes back as "abc" and "" stays "". No character inside the text is
            ' changed, so a quote as in "it's" passes through untouched.
            If (strString <> "") Then
                ReplaceSQLSpecialChars = strString
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function

    Public Function UpdateLISCode(ByVal strType As String, ByVal strDLCode As String, _
                                  ByVal strLISCode As String) As Boolean

        Dim strDebugInfo As String = "with strType = " & strType & ", strDLCode = " & strDLCode & ", strLISCode = " & strLISCode

        UpdateLISCode = False

        Try

            ' Logged before the connection opens, so this line appears even while OpenConnection
            ' is still retrying.
            WriteTXTDebugFile("Updating " & strType & " " & strDLCode & " with LIS code " & strLISCode)

            ' From here on, the steps match the add methods: named inputs, the @Success and
            ' @retMessage outputs, and one ExecuteNonQuery.
            OpenConnection()

            myCmd = New SqlCommand("sp_LISUpdateCode", myConn)
            myCmd.CommandType = CommandType.StoredProcedure

            ' strType is sent as given, so which type names are recognised is decided inside the
            ' procedure.
            myCmd.Parameters.AddWithValue("@Type", strType)
            myCmd.Parameters.AddWithValue("@DLCode", strDLCode)
            myCmd.Parameters.AddWithValue("@LISCode", strLISCode)

            myCmd.Parameters.AddWithValue("@Success", "")
            myCmd.Parameters("@Success").SqlDbType = SqlDbType.Int
            myCmd.Parameters("@Success").Direction = ParameterDirection.Output

            myCmd.Parameters.AddWithValue("@retMessage", "")
            myCmd.Parameters("@retMessage").SqlDbType = SqlDbType.VarChar
            myCmd.Parameters("@retMessage").Size = 100
            myCmd.Parameters("@retMessage").Direction = ParameterDirection.Output

            myCmd.ExecuteNonQuery()

            If (myCmd.Parameters("@Success").Value = 1) Then
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
                UpdateLISCode = True
            Else
                WriteTXTDebugFile(myCmd.Parameters("@retMessage").Value)
            End If

            CloseConnection()

            If (iDebug = 1) Then
                WriteTXTDebugFile("Debug: Executed procedure '" & Reflection.MethodBase.GetCurrentMethod.Name & "'" & strDebugInfo)
            End If

        Catch myException As Exception
            WriteTXTErrorFile("Error on '" & Reflection.MethodBase.GetCurrentMethod.Name & "': " & myException.ToString & strDebugInfo)
        End Try

    End Function
End Module
