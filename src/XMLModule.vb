' Turns incoming XML message files into database actions and also reads settings from an XML
' configuration file. ParseXMLIncomingFile loads a file, finds the ulisa root and sends each child
' element (add, status, delete, getlist, casecompleted, ack, updatecode) to a handler. Each
' handler reads case, specimen, block or slide fields and calls database routines such as AddCase,
' DeleteSlide, UpdateStatus or UpdateLISCode, then returns a Boolean. The results are combined
' into one flag per file, and a false flag or any exception moves the file into an Errors folder
' under strIncomingPath. Module-level settings such as iDebug, strSuperULISAPath and
' iSuperULISAAddRecord are shared by all routines.
Imports System.IO
Imports System.Xml
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Net.Mail

''' <summary>
''' Most routines here follow one pattern: set a False (or empty) result before the Try, catch every
''' exception, and log it with WriteTXTErrorFile together with the strParameters text. A failure
''' therefore reaches the caller as a False or empty result, never as an exception.
''' </summary>
Module XMLModule

    ''' <summary>
    ''' Looks up one setting and returns its text, or "" if the lookup fails in any way. The
    ''' parameter has no declared type, so it is late-bound and is only used through UCase and
    ''' string concatenation.
    ''' </summary>
    Public Function GetXMLConfigValue(ByVal strConfigParameter) As String

        Dim strParameters As String = " using strConfigParamter '" & strConfigParameter & "'"
        ' This default is what callers get when the file is missing, the XML is malformed or the
        ' node is absent, because the Catch block does not assign a result.
        GetXMLConfigValue = ""

        Try
            Dim strPath As String = ""

            ' Only the four database names are compared without regard to case. For example,
            ' "Server" becomes "SERVER" and maps to /superulisaconfig/database/server.
            Select Case UCase(strConfigParameter)
                Case UCase("databasename") : strPath = "/superulisaconfig/database/databasename"
                Case UCase("server") : strPath = "/superulisaconfig/database/server"
                Case UCase("user") : strPath = "/superulisaconfig/database/user"
                Case UCase("password") : strPath = "/superulisaconfig/database/password"
                ' Any other name is added to the XPath exactly as given, so "timeout" is looked up
                ' as /superulisaconfig/configuration/timeout, and XPath is case-sensitive there.
                Case Else : strPath = "/superulisaconfig/configuration/" & strConfigParameter
            End Select

            Dim doc As XPathDocument

            ' The configuration file is loaded from disk again on every call. Changes to it are
            ' seen at once, but a loop of lookups reads the file once per lookup.
            doc = New XPathDocument(strSuperULISAPath & strSuperULISAConfigFile)
            Dim nav As XPathNavigator = doc.CreateNavigator()

            ' SelectSingleNode returns Nothing when the path does not match. Reading .Value then
            ' throws, and the Catch turns that into a logged error and an empty result.
            GetXMLConfigValue = nav.SelectSingleNode(strPath).Value
            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Processes one incoming message file from start to finish. A file that fails is copied into
    ''' strIncomingPath\Errors\ and removed from its place. A file that processes cleanly is left
    ''' where it is, because this method does not delete it.
    ''' </summary>
    Public Sub ParseXMLIncomingFile(ByVal strFilePath As String)
        Dim strParameters As String = " using strFilePath '" & strFilePath & "'"
        Dim strErrorPath As String

        ' strIncomingPath is used without a trailing separator here, so "C:\in" gives
        ' "C:\in\Errors\".
        strErrorPath = strIncomingPath & "\Errors\"

        ' The name is taken before the Try so that the Catch block can still use it to build the
        ' target path in the Errors folder.
        Dim strFilename As String = My.Computer.FileSystem.GetFileInfo(strFilePath).Name

        Try
            Dim doc As XmlDocument
            Dim objUlisaNode As XmlNode
            Dim elem As XmlNode
            Dim strSQLUpdate As String
            Dim bCorrectFile As Boolean

            doc = New XmlDocument
            ' With no resolver, Load does not fetch external DTDs or entities that the message
            ' file refers to.
            doc.XmlResolver = Nothing

            ' Starts true and is only ever switched to false. Once any handler reports a failure,
            ' the file goes to Errors, but the remaining children are still processed.
            bCorrectFile = True

            ' A file that has vanished before processing starts is skipped without any log entry.
            If System.IO.File.Exists(strFilePath) = False Then Exit Sub
            doc.Load(strFilePath)

            ' XPath is case-sensitive, so only the root spellings "ulisa" and "ULISA" are
            ' accepted. A root such as "Ulisa" is treated as having no root.
            objUlisaNode = doc.SelectSingleNode("ulisa")

            If objUlisaNode Is Nothing Then
                objUlisaNode = doc.SelectSingleNode("ULISA")
            End If

            If objUlisaNode Is Nothing Then
                If System.IO.Directory.Exists(strErrorPath) = False Then System.IO.Directory.CreateDirectory(strErrorPath)
                WriteTXTDebugFile("File '" & strFilePath & "' does not have a root node (ulisa). File moved to errors folder.")
                If File.Exists(strFilePath) = True Then
                    ' The copy overwrites any file of the same name already in Errors. The
                    ' original is then deleted, which together acts as a move that replaces an
                    ' older failed copy.
                    File.Copy(strFilePath, strErrorPath & strFilename, True)
                    File.Delete(strFilePath)
                End If
                Exit Sub '  Something wrong with XML file
            End If

            ' Child element names are matched without regard to case through UCase. Children whose
            ' names are not listed below are ignored without any log entry.
            For Each elem In objUlisaNode.ChildNodes

                Select Case UCase(elem.Name)
                    Case UCase("add")
                        ' When iSuperULISAAddRecord is 0, the add element is not inserted as new
                        ' records. Instead UpdateAddedItems turns it into SQL update statements,
                        ' and this branch never marks the file as failed.
                        If iSuperULISAAddRecord = 0 Then
                            ' Removes the extension and its dot from the file name. For example,
                            ' with strFileExtension holding "xml", "case123.xml" (11 characters)
                            ' keeps 11 - 3 - 1 = 7 characters, "case123", and this line builds
                            ' "case123.upd".
                            strSQLUpdate = Mid(My.Computer.FileSystem.GetFileInfo(strFilePath).Name, 1, Len(My.Computer.FileSystem.GetFileInfo(strFilePath).Name) - Len(strFileExtension) - 1)
                            strSQLUpdate = strSQLUpdate & ".upd"
                            UpdateAddedItems(elem)
                            ' File.Move throws when the target exists, so any older .upd of the
                            ' same name is deleted first. The file at strSQLUpdatePath &
                            ' strSQLUpdateFile is then renamed after the message file.
                            If File.Exists(strSQLUpdatePath & strSQLUpdate) Then File.Delete(strSQLUpdatePath & strSQLUpdate)
                            If File.Exists(strSQLUpdatePath & strSQLUpdateFile) Then File.Move(strSQLUpdatePath & strSQLUpdateFile, strSQLUpdatePath & strSQLUpdate)
                            ' The raw add element is logged to the message table in both branches,
                            ' whether or not the handler succeeded.
                            InsertMessageInTable(elem.OuterXml, "add", strFilename, strIncomingPath)
                        Else
                            ' This nested If keeps the flag sticky: a False result clears it, and
                            ' a later success cannot set it back to True.
                            If AddItems(elem, strFilePath) = False Then If bCorrectFile = True Then bCorrectFile = False
                            InsertMessageInTable(elem.OuterXml, "add", strFilename, strIncomingPath)
                        End If

                    Case UCase("status")
                        If UpdateItemStatus(elem) = False Then If bCorrectFile = True Then bCorrectFile = False
                        InsertMessageInTable(elem.OuterXml, "update", strFilename, strIncomingPath)

                    Case UCase("delete")
                        If DeleteItems(elem) = False Then If bCorrectFile = True Then bCorrectFile = False
                        InsertMessageInTable(elem.OuterXml, "delete", strFilename, strIncomingPath)

                    ' getlist has no result to check, so it never marks the file as failed. If the
                    ' listname attribute is missing, reading .Value throws and the whole file goes
                    ' to Errors through the Catch.
                    Case UCase("getlist")
                        GetXMLList(elem.Attributes("listname").Value)

                    ' Unlike add, status and delete, casecompleted, ack and updatecode are not
                    ' recorded with InsertMessageInTable.
                    Case UCase("casecompleted")
                        If UpdateXMLCaseCompleted(elem) = False Then If bCorrectFile = True Then bCorrectFile = False

                    Case UCase("ack")
                        ' Only an ack whose status attribute is "updateoperation" (in any case) is
                        ' acted on. Other status values are ignored, and a missing status
                        ' attribute throws.
                        Select Case UCase(elem.Attributes("status").Value)
                            Case UCase("updateoperation")
                                If UpdateXMLOperations(elem) = False Then If bCorrectFile = True Then bCorrectFile = False
                        End Select

                    Case UCase("updatecode")
                        If UpdateXMLLISCodes(elem) = False Then If bCorrectFile = True Then bCorrectFile = False

                End Select

            Next

            ' Reached only after every child has been handled, so a file with several failures is
            ' logged and moved once.
            If bCorrectFile = False Then
                If System.IO.Directory.Exists(strErrorPath) = False Then System.IO.Directory.CreateDirectory(strErrorPath)
                WriteTXTDebugFile("File '" & strFilePath & "' processed with errors. File moved to errors folder.")
                If File.Exists(strFilePath) = True Then
                    File.Copy(strFilePath, strErrorPath & strFilename, True)
                    File.Delete(strFilePath)
                End If
            End If

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            ' An exception stops the loop part way, and children handled before it keep their
            ' database effects. The file is still moved to Errors and the error is logged last,
            ' after the move.
            If System.IO.Directory.Exists(strErrorPath) = False Then System.IO.Directory.CreateDirectory(strErrorPath)
            WriteTXTDebugFile("File '" & strFilePath & "' processed with errors. File moved to errors folder.")
            If File.Exists(strFilePath) = True Then
                File.Copy(strFilePath, strErrorPath & strFilename, True)
                File.Delete(strFilePath)
            End If
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Sub

    ''' <summary>
    ''' Sends each child of a delete element (case, specimens, blocks or slides) to the matching
    ''' delete routine and combines their results with the same sticky flag.
    ''' </summary>
    Private Function DeleteItems(ByVal objDeleteNode As XmlNode) As Boolean
        Dim strParameters As String = " using node '" & objDeleteNode.OuterXml & "'"

        DeleteItems = False
        Try
            Dim bCorrectFile As Boolean


            bCorrectFile = True

            ' Enumerating an XmlNode walks its direct child nodes, so this loop is the same as
            ' looping over ChildNodes.
            For Each elem As XmlNode In objDeleteNode
                Select Case UCase(elem.Name)
                    Case UCase("case")
                        If DeleteCases(elem) = False Then If bCorrectFile = True Then bCorrectFile = False
                    Case UCase("specimens")
                        If DeleteSpecimens(elem) = False Then If bCorrectFile = True Then bCorrectFile = False
                    Case UCase("blocks")
                        If DeleteBlocks(elem) = False Then If bCorrectFile = True Then bCorrectFile = False
                    Case UCase("slides")
                        If DeleteSlides(elem) = False Then If bCorrectFile = True Then bCorrectFile = False
                End Select
                ' The result is assigned inside the loop. A delete element with no children
                ' therefore returns False, while one whose children all have unrecognised names
                ' returns True.
                DeleteItems = bCorrectFile
            Next

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every slide listed under a slides element, all of which belong to the case named in
    ''' its caseid attribute. Returns True only if every DeleteSlide call succeeded.
    ''' </summary>
    Private Function DeleteSlides(ByVal objSlidesNode As XmlNode) As Boolean
        Dim strParameters As String = " using node '" & objSlidesNode.OuterXml & "'"

        DeleteSlides = False
        Try
            Dim strSpecimen, strBlock, strSlide, strDeleteNotes, strCaseId As String
            Dim objSlideNode As XmlNode
            Dim bCorrectFile As Boolean


            bCorrectFile = True

            ' A missing caseid attribute makes Attributes return Nothing. The exception that
            ' follows turns into a False result before any slide is touched.
            strCaseId = objSlidesNode.Attributes("caseid").Value

            ' Every child node is treated as a slide, whatever its name. Each one must hold
            ' specimenid, blockid and slideid elements, or the exception ends the loop and the
            ' remaining slides are not deleted.
            For Each objSlideNode In objSlidesNode
                strSpecimen = objSlideNode.SelectSingleNode("specimenid").InnerText
                strBlock = objSlideNode.SelectSingleNode("blockid").InnerText
                strSlide = objSlideNode.SelectSingleNode("slideid").InnerText
                strDeleteNotes = ""
                If CheckIfNodeExists(objSlideNode, "deletenotes") Then
                    ' Deletion notes are cut to their first 50 characters. A 70-character note is
                    ' stored as characters 1 to 50.
                    strDeleteNotes = Mid(objSlideNode.SelectSingleNode("deletenotes").InnerText, 1, 50)
                End If
                If DeleteSlide(strCaseId, strSpecimen, strBlock, strSlide, strDeleteNotes) = False Then If bCorrectFile = True Then bCorrectFile = False
            Next

            DeleteSlides = bCorrectFile

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as DeleteSlides one level up: each child must give specimenid and blockid, the
    ''' case comes from the parent's caseid attribute, and the result is True only if every
    ''' DeleteBlock succeeded.
    ''' </summary>
    Private Function DeleteBlocks(ByVal objBlocksNode As XmlNode) As Boolean
        Dim strParameters As String = " using node '" & objBlocksNode.OuterXml & "'"

        DeleteBlocks = False
        Try
            Dim strSpecimen, strBlock, strDeleteNotes, strCaseId As String
            Dim objBlockNode As XmlNode
            Dim bCorrectFile As Boolean

            bCorrectFile = True

            ' The debug line below runs before the result is set. An exception in either line
            ' still leaves the result False.
            strCaseId = objBlocksNode.Attributes("caseid").Value

            For Each objBlockNode In objBlocksNode
                strSpecimen = objBlockNode.SelectSingleNode("specimenid").InnerText
                strBlock = objBlockNode.SelectSingleNode("blockid").InnerText
                strDeleteNotes = ""
                If CheckIfNodeExists(objBlockNode, "deletenotes") Then
                    strDeleteNotes = Mid(objBlockNode.SelectSingleNode("deletenotes").InnerText, 1, 50)
                End If
                If DeleteBlock(strCaseId, strSpecimen, strBlock, strDeleteNotes) = False Then If bCorrectFile = True Then bCorrectFile = False
            Next

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)

            DeleteBlocks = bCorrectFile
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Deletes each specimen listed under the element for the case in its caseid attribute. Notes
    ''' are cut to 50 characters, as in the block and slide versions.
    ''' </summary>
    Private Function DeleteSpecimens(ByVal objSpecimensNode As XmlNode) As Boolean
        Dim strParameters As String = " using node '" & objSpecimensNode.OuterXml & "'"

        DeleteSpecimens = False
        Try
            Dim strSpecimen, strDeleteNotes, strCaseId As String
            Dim objSpecimenNode As XmlNode
            Dim bCorrectFile As Boolean


            bCorrectFile = True

            strCaseId = objSpecimensNode.Attributes("caseid").Value

            For Each objSpecimenNode In objSpecimensNode
                strSpecimen = objSpecimenNode.SelectSingleNode("specimenid").InnerText
                strDeleteNotes = ""
                If CheckIfNodeExists(objSpecimenNode, "deletenotes") Then
                    strDeleteNotes = Mid(objSpecimenNode.SelectSingleNode("deletenotes").InnerText, 1, 50)
                End If
                If DeleteSpecimen(strCaseId, strSpecimen, strDeleteNotes) = False Then If bCorrectFile = True Then bCorrectFile = False
            Next

            DeleteSpecimens = bCorrectFile

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)

        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' A case element describes a single case through its own caseid attribute and has no child
    ''' list, so exactly one DeleteCase call is made.
    ''' </summary>
    Private Function DeleteCases(ByVal objCaseNode As XmlNode) As Boolean
        Dim strParameters As String = " using node '" & objCaseNode.OuterXml & "'"
        Dim strCase, strNotes As String

        DeleteCases = False
        Try

            Dim bCorrectFile As Boolean

            bCorrectFile = True

            ' An empty caseid attribute is still passed on to DeleteCase. Only a missing attribute
            ' throws here.
            strCase = objCaseNode.Attributes("caseid").Value
            strNotes = ""
            If CheckIfNodeExists(objCaseNode, "deletenotes") Then
                strNotes = Mid(objCaseNode.SelectSingleNode("deletenotes").InnerText, 1, 50)
            End If

            If DeleteCase(strCase, strNotes) = False Then If bCorrectFile = True Then bCorrectFile = False

            DeleteCases = bCorrectFile

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)

        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Handles a status element in two levels: each child is a group, and each grandchild is an
    ''' item whose element name says what kind of item it is. Every item ends in one UpdateStatus
    ''' call.
    ''' </summary>
    Private Function UpdateItemStatus(ByVal objUpdatesNode As XmlNode) As Boolean
        Dim strParameters As String = " using node '" & objUpdatesNode.OuterXml & "'"
        UpdateItemStatus = False
        Try
            Dim strStatus, strLocation, strDate, strNotes, strSpecimen, strBlock, strSlide, strItem, strCase As String
            Dim objStatusNode As XmlNode
            Dim objItemNode As XmlNode
            Dim bCorrectFile As Boolean

            bCorrectFile = True

            For Each objStatusNode In objUpdatesNode
                For Each objItemNode In objStatusNode.ChildNodes
                    strItem = objItemNode.Name
                    ' caseid is read here as a child element, not an attribute as in the delete
                    ' and add handlers. An item without it throws and ends the whole update.
                    strCase = objItemNode.SelectSingleNode("caseid").InnerText
                    ' Optional fields default to an empty string. A case-level item, for example,
                    ' leaves specimen, block and slide empty, and UpdateStatus receives only the
                    ' case.
                    If CheckIfNodeExists(objItemNode, "specimenid") Then strSpecimen = objItemNode.SelectSingleNode("specimenid").InnerText Else strSpecimen = ""
                    If CheckIfNodeExists(objItemNode, "blockid") Then strBlock = objItemNode.SelectSingleNode("blockid").InnerText Else strBlock = ""
                    If CheckIfNodeExists(objItemNode, "slideid") Then strSlide = objItemNode.SelectSingleNode("slideid").InnerText Else strSlide = ""
                    If CheckIfNodeExists(objItemNode, "status") Then strStatus = objItemNode.SelectSingleNode("status").InnerText Else strStatus = ""
                    If CheckIfNodeExists(objItemNode, "location") Then strLocation = objItemNode.SelectSingleNode("location").InnerText Else strLocation = ""
                    If CheckIfNodeExists(objItemNode, "datetime") Then strDate = objItemNode.SelectSingleNode("datetime").InnerText Else strDate = ""
                    If CheckIfNodeExists(objItemNode, "notes") Then strNotes = objItemNode.SelectSingleNode("notes").InnerText Else strNotes = ""
                    If UpdateStatus(strCase, strSpecimen, strBlock, strSlide, strStatus, strLocation, strDate, strNotes) = False Then
                        If bCorrectFile = True Then bCorrectFile = False
                    Else
                        ' This match is case-sensitive and only affects logging. An item named
                        ' "Slides" is still updated, but no line is written for it.
                        Select Case strItem
                            Case "case" : WriteTXTDebugFile("Update status on case " & strCase)
                            Case "specimens" : WriteTXTDebugFile("Update status on specimen " & strSpecimen & " (case='" & strCase & "')")
                            Case "blocks" : WriteTXTDebugFile("Update status on block " & strBlock & " (case='" & strCase & "', specimen='" & strSpecimen & "')")
                            Case "slides" : WriteTXTDebugFile("Update status on slide " & strSlide & " (case='" & strCase & "', specimen='" & strSpecimen & "',block='" & strBlock & "')")
                        End Select
                    End If
                Next
            Next
            UpdateItemStatus = bCorrectFile
            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Each child of an ack element carries an operation identifier as its text, which
    ''' UpdateOperationStatus marks. An ack with no children returns True.
    ''' </summary>
    Private Function UpdateXMLOperations(ByVal objRootNode As XmlNode) As Boolean
        Dim strParameters As String = " using node '" & objRootNode.OuterXml & "'"

        UpdateXMLOperations = False
        Try

            Dim objNode As XmlNode
            Dim bCorrectFile As Boolean

            bCorrectFile = True

            For Each objNode In objRootNode.ChildNodes
                ' InnerText joins all descendant text, so the child is expected to hold only the
                ' identifier.
                If UpdateOperationStatus(objNode.InnerText) = False Then
                    If bCorrectFile = True Then bCorrectFile = False
                Else
                    WriteTXTDebugFile("Updated operation " & objNode.InnerText)

                End If
            Next

            UpdateXMLOperations = bCorrectFile
            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Marks each case named by a child's caseid attribute as completed. Returns False if any
    ''' SetCaseCompleted call fails, and returns True for an element with no children.
    ''' </summary>
    Private Function UpdateXMLCaseCompleted(ByVal objRootNode As XmlNode) As Boolean
        Dim strParameters As String = " using node '" & objRootNode.OuterXml & "'"
        UpdateXMLCaseCompleted = False

        Try

            Dim objNode As XmlNode
            Dim bCorrectFile As Boolean

            bCorrectFile = True

            For Each objNode In objRootNode.ChildNodes
                ' A child with an empty caseid is skipped and does not count as a failure. A child
                ' with no caseid attribute at all throws and ends the loop.
                If objNode.Attributes("caseid").Value <> "" Then
                    If SetCaseCompleted(objNode.Attributes("caseid").Value) = False Then
                        If bCorrectFile = True Then bCorrectFile = False
                    Else
                        WriteTXTDebugFile("Case " & objNode.Attributes("caseid").Value & " set as completed by LIS")
                    End If
                End If
            Next

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
            UpdateXMLCaseCompleted = bCorrectFile
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether any direct child of the node has the given name, compared without regard to
    ''' case. Grandchildren are not searched.
    ''' </summary>
    Private Function CheckIfNodeExists(ByVal objRootNode As XmlNode, ByVal strNodeName As String) As Boolean
        Dim strParameters As String = " using node '" & objRootNode.OuterXml & "', strNodeName '" & strNodeName & "'"
        Dim objNode As XmlNode

        Try
            ' Debug.WriteLine is compiled only into builds with the DEBUG symbol, so release
            ' builds skip this trace.
            Debug.WriteLine(objRootNode.OuterXml)

            CheckIfNodeExists = False
            ' The callers pair a True result with SelectSingleNode, which is case-sensitive. The
            ' element must therefore be spelled in lower case for the later read to find it.
            For Each objNode In objRootNode
                If UCase(objNode.Name) = UCase(strNodeName) Then
                    CheckIfNodeExists = True
                    Exit For
                End If
            Next

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Sends each child of an add element (case, specimens, blocks or slides) to the matching
    ''' AddXML routine and combines their results.
    ''' </summary>
    Private Function AddItems(ByVal objAddNode As XmlNode, ByVal strFilePath As String) As Boolean
        Dim strParameters As String = " using node '" & objAddNode.OuterXml & "'"

        AddItems = False
        Try
            Dim bCorrectFile As Boolean

            bCorrectFile = True

            For Each elem As XmlNode In objAddNode
                Select Case UCase(elem.Name)
                    Case UCase("case")
                        If AddXMLCases(elem, strFilePath) = False Then If bCorrectFile = True Then bCorrectFile = False
                    Case UCase("specimens")
                        If AddXMLSpecimens(elem, strFilePath) = False Then If bCorrectFile = True Then bCorrectFile = False
                    Case UCase("blocks")
                        If AddXMLBlocks(elem, strFilePath) = False Then If bCorrectFile = True Then bCorrectFile = False
                    Case UCase("slides")
                        If AddXMLSlides(elem, strFilePath) = False Then If bCorrectFile = True Then bCorrectFile = False
                End Select

            Next
            ' Set after the loop, so unlike DeleteItems an add element with no children returns
            ' True.
            AddItems = bCorrectFile
            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Passes the patient fields of a case element to AddPatient. The result is True even when
    ''' AddPatient fails or an exception occurs, because it is set before the Try and never changed.
    ''' </summary>
    Private Function AddXMLPatient(ByVal objCaseNode As XmlNode, ByVal strFilePath As String) As Boolean
        Dim strParameters As String = " using node '" & objCaseNode.OuterXml & ", strFilePath = " & strFilePath
        Dim strPatientId, strLastName, strFirstName, strMiddleName As String


        AddXMLPatient = True
        Try
            strPatientId = "0"
            strFirstName = ""
            strMiddleName = ""
            strLastName = ""

            If Not objCaseNode.SelectSingleNode("patientid") Is Nothing Then strPatientId = objCaseNode.SelectSingleNode("patientid").InnerText

            ' "0" stands for no patient here. With no patientid element, or one holding "0", the
            ' name fields stay empty, yet AddPatient is still called with id "0".
            If strPatientId <> "0" Then

                If Not objCaseNode.SelectSingleNode("firstname") Is Nothing Then strFirstName = objCaseNode.SelectSingleNode("firstname").InnerText
                If Not objCaseNode.SelectSingleNode("middlename") Is Nothing Then strMiddleName = objCaseNode.SelectSingleNode("middlename").InnerText
                If Not objCaseNode.SelectSingleNode("lastname") Is Nothing Then strLastName = objCaseNode.SelectSingleNode("lastname").InnerText

            End If

            AddPatient(strPatientId, strFirstName, strMiddleName, strLastName)

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)

        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)

        End Try
    End Function


    ''' <summary>
    ''' Adds one case from a case element. The case id comes from the caseid attribute, and the
    ''' other fields are optional elements that default to empty strings ("0" for patient and
    ''' tpidadded).
    ''' </summary>
    Private Function AddXMLCases(ByVal objCaseNode As XmlNode, ByVal strFilePath As String) As Boolean
        Dim strParameters As String = " using node '" & objCaseNode.OuterXml & ", strFilePath = " & strFilePath
        Dim strCase, strShortText, strComments, strExternalCode, strLISCode, strPathologist, strPatientId, strTPIDAdded As String


        AddXMLCases = False
        Try
            strPatientId = "0"
            strPathologist = ""
            strShortText = ""
            strExternalCode = ""
            strLISCode = ""
            strComments = ""
            strTPIDAdded = "0"

            strCase = objCaseNode.Attributes("caseid").Value

            ' An empty caseid is logged and returns False without touching the database. A missing
            ' attribute throws and also ends in False.
            If strCase = "" Then
                WriteTXTDebugFile("Case empty processing case node on " & strFilePath)
                Exit Function
            End If
            If Not objCaseNode.SelectSingleNode("pathologist") Is Nothing Then strPathologist = objCaseNode.SelectSingleNode("pathologist").InnerText
            If Not objCaseNode.SelectSingleNode("patientid") Is Nothing Then strPatientId = objCaseNode.SelectSingleNode("patientid").InnerText
            If Not objCaseNode.SelectSingleNode("shorttext") Is Nothing Then strShortText = objCaseNode.SelectSingleNode("shorttext").InnerText
            If Not objCaseNode.SelectSingleNode("externalcode") Is Nothing Then strExternalCode = objCaseNode.SelectSingleNode("externalcode").InnerText
            If Not objCaseNode.SelectSingleNode("liscode") Is Nothing Then strLISCode = objCaseNode.SelectSingleNode("liscode").InnerText
            If Not objCaseNode.SelectSingleNode("notes") Is Nothing Then strComments = objCaseNode.SelectSingleNode("notes").InnerText
            ' Only the exact text "1" counts as set. "true", " 1" or "2" all become "0".
            If Not objCaseNode.SelectSingleNode("tpidadded") Is Nothing Then
                strTPIDAdded = objCaseNode.SelectSingleNode("tpidadded").InnerText
                If strTPIDAdded <> "1" Then strTPIDAdded = "0"
            End If

            ' The patient is added before the case, and its Boolean result is ignored. Only the
            ' AddCase result decides this function's return value.
            AddXMLPatient(objCaseNode, strFilePath)
            AddXMLCases = AddCase(strCase, strShortText, strComments, strExternalCode, strLISCode, strPathologist, strPatientId, strTPIDAdded)

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)

        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)

        End Try
    End Function

    ''' <summary>
    ''' Adds every specimen listed under a specimens element for the case in its caseid attribute.
    ''' Children missing required fields are logged and counted as failures, but the loop goes on
    ''' with the next child.
    ''' </summary>
    Private Function AddXMLSpecimens(ByVal objSpecimensNode As XmlNode, ByVal strFilePath As String) As Boolean
        Dim strParameters As String = " using node '" & objSpecimensNode.OuterXml & ", strFilePath = " & strFilePath
        Dim strSpecimen, strCase, strShortText, strComments, strExternalCode, strLISCode, strTissueType As String
        Dim objSpecimenNode As XmlNode
        Dim bCorrectFile As Boolean
        Dim iPrinted As Integer
        Dim strTPIDAdded As String

        AddXMLSpecimens = False
        Try
            strShortText = ""
            strExternalCode = ""
            strLISCode = ""
            strComments = ""
            iPrinted = 0
            bCorrectFile = True
            strTPIDAdded = "0"

            ' A missing caseid attribute throws. An empty one is logged and returns False, and no
            ' specimen is added in either case.
            strCase = objSpecimensNode.Attributes("caseid").Value

            If strCase = "" Then
                WriteTXTDebugFile("Specimen with empty case on " & strFilePath)
                Exit Function
            End If

            For Each objSpecimenNode In objSpecimensNode.ChildNodes
                strSpecimen = ""
                strTissueType = ""
                If Not objSpecimenNode.SelectSingleNode("specimenid") Is Nothing Then strSpecimen = objSpecimenNode.SelectSingleNode("specimenid").InnerText
                If Not objSpecimenNode.SelectSingleNode("tissuetype") Is Nothing Then strTissueType = objSpecimenNode.SelectSingleNode("tissuetype").InnerText

                If strSpecimen = "" Then WriteTXTDebugFile("Specimen node does not contain specimenid element or it is empty on " & strFilePath)
                If strTissueType = "" Then WriteTXTDebugFile("Specimen node does not contain tissuetype element or it is empty on " & strFilePath)

                ' specimenid and tissuetype are both required to be non-empty. If either is
                ' missing, that child is skipped and only a debug line explains why.
                If strSpecimen <> "" And strTissueType <> "" Then
                    ' Optional fields are reset for each specimen, so a value from the previous
                    ' child is never carried into this one.
                    strShortText = ""
                    strExternalCode = ""
                    strLISCode = ""
                    strComments = ""
                    iPrinted = 0
                    strTPIDAdded = "0"

                    If Not objSpecimenNode.SelectSingleNode("shorttext") Is Nothing Then strShortText = objSpecimenNode.SelectSingleNode("shorttext").InnerText
                    If Not objSpecimenNode.SelectSingleNode("externalcode") Is Nothing Then strExternalCode = objSpecimenNode.SelectSingleNode("externalcode").InnerText
                    If Not objSpecimenNode.SelectSingleNode("liscode") Is Nothing Then strLISCode = objSpecimenNode.SelectSingleNode("liscode").InnerText
                    If Not objSpecimenNode.SelectSingleNode("notes") Is Nothing Then strComments = objSpecimenNode.SelectSingleNode("notes").InnerText
                    If Not objSpecimenNode.SelectSingleNode("tpidadded") Is Nothing Then
                        strTPIDAdded = objSpecimenNode.SelectSingleNode("tpidadded").InnerText
                        If strTPIDAdded <> "1" Then strTPIDAdded = "0"
                    End If
                    If Not objSpecimenNode.SelectSingleNode("printed") Is Nothing Then
                        ' IsNumeric accepts decimals, so "2.7" passes and is converted to 3 when
                        ' assigned to the Integer. A numeric text too large for an Integer throws
                        ' an OverflowException, which ends the loop with a False result.
                        If (IsNumeric(objSpecimenNode.SelectSingleNode("printed").InnerText)) Then
                            iPrinted = objSpecimenNode.SelectSingleNode("printed").InnerText
                        End If
                    End If
                    If AddSpecimen(strCase, strSpecimen, strTissueType, strShortText, strComments, strExternalCode, strLISCode, iPrinted, strTPIDAdded) = False Then
                        If bCorrectFile = True Then bCorrectFile = False
                    End If
                Else
                    If bCorrectFile = True Then bCorrectFile = False
                End If
            Next
            AddXMLSpecimens = bCorrectFile
            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Adds every block listed under a blocks element for the case in its caseid attribute. Each
    ''' block needs specimenid and blockid and may carry print and color settings.
    ''' </summary>
    Private Function AddXMLBlocks(ByVal objBlocksNode As XmlNode, ByVal strFilePath As String) As Boolean
        Dim strParameters As String = " using node '" & objBlocksNode.OuterXml & ", strFilePath = " & strFilePath
        Dim strBlock, strSpecimen, strCase, strShortText, strComments, strExternalCode, strLISCode As String
        Dim objBlockNode As XmlNode
        Dim bCorrectFile As Boolean
        Dim iPrinted As Integer
        Dim strExitBin, strPrinter, strColor, strTPIDAdded As String

        AddXMLBlocks = False
        Try
            strShortText = ""
            strExternalCode = ""
            strLISCode = ""
            strComments = ""
            iPrinted = 0
            strPrinter = ""
            strExitBin = ""
            strColor = ""
            bCorrectFile = True
            strTPIDAdded = "0"

            strCase = objBlocksNode.Attributes("caseid").Value

            If strCase = "" Then
                WriteTXTDebugFile("Block with empty case on " & strFilePath)
                Exit Function
            End If

            For Each objBlockNode In objBlocksNode.ChildNodes
                strSpecimen = ""
                strBlock = ""
                strPrinter = ""
                strExitBin = ""
                strColor = ""
                If Not objBlockNode.SelectSingleNode("specimenid") Is Nothing Then strSpecimen = objBlockNode.SelectSingleNode("specimenid").InnerText
                If Not objBlockNode.SelectSingleNode("blockid") Is Nothing Then strBlock = objBlockNode.SelectSingleNode("blockid").InnerText

                If strSpecimen = "" Then WriteTXTDebugFile("Block node does not contain specimenid element or it is empty on " & strFilePath)
                If strBlock = "" Then WriteTXTDebugFile("Block node does not contain blockid element or it is empty on " & strFilePath)

                ' Both ids must be non-empty. If either is missing, that block is skipped and
                ' marked failed, and the next block is still processed.
                If strSpecimen <> "" And strBlock <> "" Then
                    strShortText = ""
                    strExternalCode = ""
                    strLISCode = ""
                    strComments = ""
                    iPrinted = 0
                    strTPIDAdded = "0"

                    If Not objBlockNode.SelectSingleNode("shorttext") Is Nothing Then strShortText = objBlockNode.SelectSingleNode("shorttext").InnerText
                    If Not objBlockNode.SelectSingleNode("externalcode") Is Nothing Then strExternalCode = objBlockNode.SelectSingleNode("externalcode").InnerText
                    If Not objBlockNode.SelectSingleNode("liscode") Is Nothing Then strLISCode = objBlockNode.SelectSingleNode("liscode").InnerText
                    If Not objBlockNode.SelectSingleNode("notes") Is Nothing Then strComments = objBlockNode.SelectSingleNode("notes").InnerText
                    If Not objBlockNode.SelectSingleNode("tpidadded") Is Nothing Then
                        strTPIDAdded = objBlockNode.SelectSingleNode("tpidadded").InnerText
                        If strTPIDAdded <> "1" Then strTPIDAdded = "0"
                    End If
                    If Not objBlockNode.SelectSingleNode("printed") Is Nothing Then
                        If (IsNumeric(objBlockNode.SelectSingleNode("printed").InnerText)) Then
                            iPrinted = objBlockNode.SelectSingleNode("printed").InnerText
                        End If
                    End If
                    ' printer, exitbin and color are passed to AddBlock as read. The 1 to 3 check
                    ' on the exit bin is applied only in PosUpdateAddedItems.
                    If Not objBlockNode.SelectSingleNode("printer") Is Nothing Then strPrinter = objBlockNode.SelectSingleNode("printer").InnerText
                    If Not objBlockNode.SelectSingleNode("exitbin") Is Nothing Then strExitBin = objBlockNode.SelectSingleNode("exitbin").InnerText
                    If Not objBlockNode.SelectSingleNode("color") Is Nothing Then strColor = objBlockNode.SelectSingleNode("color").InnerText

                    If AddBlock(strCase, strSpecimen, strBlock, strShortText, strComments, strExternalCode, strLISCode, iPrinted, strPrinter, strExitBin, strColor, strTPIDAdded) = False Then
                        If bCorrectFile = True Then bCorrectFile = False
                    End If
                Else
                    If bCorrectFile = True Then bCorrectFile = False
                End If
            Next
            AddXMLBlocks = bCorrectFile
            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Adds every slide listed under a slides element for the case in its caseid attribute. Slides
    ''' need four identifying fields where blocks need two.
    ''' </summary>
    Private Function AddXMLSlides(ByVal objSlidesNode As XmlNode, ByVal strFilePath As String) As Boolean
        Dim strParameters As String = " using node '" & objSlidesNode.OuterXml & ", strFilePath = " & strFilePath
        Dim strSlide, strBlock, strSpecimen, strCase, strShortText, strComments, strExternalCode, strLISCode, strProtocol As String
        Dim objSlideNode As XmlNode
        Dim bCorrectFile As Boolean
        Dim iPrinted As Integer
        Dim strTPIDAdded As String

        AddXMLSlides = False
        Try
            strShortText = ""
            strExternalCode = ""
            strLISCode = ""
            strComments = ""
            iPrinted = 0
            bCorrectFile = True
            strTPIDAdded = "0"

            strCase = objSlidesNode.Attributes("caseid").Value

            If strCase = "" Then
                WriteTXTDebugFile("Slide with empty case on " & strFilePath)
                Exit Function
            End If

            For Each objSlideNode In objSlidesNode.ChildNodes
                strSpecimen = ""
                strBlock = ""
                strSlide = ""
                strProtocol = ""
                If Not objSlideNode.SelectSingleNode("specimenid") Is Nothing Then strSpecimen = objSlideNode.SelectSingleNode("specimenid").InnerText
                If Not objSlideNode.SelectSingleNode("blockid") Is Nothing Then strBlock = objSlideNode.SelectSingleNode("blockid").InnerText
                If Not objSlideNode.SelectSingleNode("slideid") Is Nothing Then strSlide = objSlideNode.SelectSingleNode("slideid").InnerText
                If Not objSlideNode.SelectSingleNode("protocol") Is Nothing Then strProtocol = objSlideNode.SelectSingleNode("protocol").InnerText

                If strSpecimen = "" Then WriteTXTDebugFile("Slide node does not contain specimenid element or it is empty on " & strFilePath)
                If strBlock = "" Then WriteTXTDebugFile("Slide node does not contain blockid element or it is empty on " & strFilePath)
                If strSlide = "" Then WriteTXTDebugFile("Slide node does not contain slideid element or it is empty on " & strFilePath)
                If strProtocol = "" Then WriteTXTDebugFile("Slide node does not contain protocol element or it is empty on " & strFilePath)


                ' specimenid, blockid, slideid and protocol must all be non-empty. Any missing one
                ' skips the slide and marks the element failed, with one debug line for each
                ' missing field.
                If strSpecimen <> "" And strBlock <> "" And strSlide <> "" And strProtocol <> "" Then
                    strShortText = ""
                    strExternalCode = ""
                    strLISCode = ""
                    strComments = ""
                    iPrinted = 0
                    strTPIDAdded = "0"

                    If Not objSlideNode.SelectSingleNode("shorttext") Is Nothing Then strShortText = objSlideNode.SelectSingleNode("shorttext").InnerText
                    If Not objSlideNode.SelectSingleNode("externalcode") Is Nothing Then strExternalCode = objSlideNode.SelectSingleNode("externalcode").InnerText
                    If Not objSlideNode.SelectSingleNode("liscode") Is Nothing Then strLISCode = objSlideNode.SelectSingleNode("liscode").InnerText
                    If Not objSlideNode.SelectSingleNode("notes") Is Nothing Then strComments = objSlideNode.SelectSingleNode("notes").InnerText
                    If Not objSlideNode.SelectSingleNode("tpidadded") Is Nothing Then
                        strTPIDAdded = objSlideNode.SelectSingleNode("tpidadded").InnerText
                        If strTPIDAdded <> "1" Then strTPIDAdded = "0"
                    End If
                    If Not objSlideNode.SelectSingleNode("printed") Is Nothing Then
                        If (IsNumeric(objSlideNode.SelectSingleNode("printed").InnerText)) Then
                            iPrinted = objSlideNode.SelectSingleNode("printed").InnerText
                        End If
                    End If

                    If AddSlide(strCase, strSpecimen, strBlock, strSlide, strProtocol, strShortText, strComments, strExternalCode, strLISCode, iPrinted, strTPIDAdded) = False Then
                        If bCorrectFile = True Then bCorrectFile = False
                    End If
                Else
                    If bCorrectFile = True Then bCorrectFile = False
                End If
            Next
            AddXMLSlides = bCorrectFile
            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Handles an updatecode element. Each child is a collection named cases, specimens, blocks or
    ''' slides, and each of its entries pairs a DL_ id with a LIS id passed to UpdateLISCode.
    ''' </summary>
    Private Function UpdateXMLLISCodes(ByVal objUpdateNode As XmlNode) As Boolean
        Dim strParameters As String = "using node " & objUpdateNode.OuterXml
        Dim objMainNode, objChildNode As XmlNode
        Dim strItemId, strLISCode, strNodeName As String
        Dim bCorrectFile As Boolean

        ' Unlike the other handlers, the result is not set before the Try. On an exception the
        ' function returns the Boolean default, False, and it writes no debug line on success.
        bCorrectFile = True
        Try
            For Each objChildNode In objUpdateNode.ChildNodes
                strNodeName = objChildNode.Name
                For Each objMainNode In objChildNode.ChildNodes
                    strItemId = ""
                    strLISCode = ""
                    ' These comparisons are case-sensitive, so a collection named "Cases" matches
                    ' none of them. Its entries are then skipped because both ids stay empty.
                    If strNodeName = "cases" Then
                        strItemId = objMainNode.SelectSingleNode("DL_caseid").InnerText
                        strLISCode = objMainNode.SelectSingleNode("caseid").InnerText
                    End If
                    If strNodeName = "specimens" Then
                        strItemId = objMainNode.SelectSingleNode("DL_specimenid").InnerText
                        strLISCode = objMainNode.SelectSingleNode("specimenid").InnerText
                    End If
                    If strNodeName = "blocks" Then
                        strItemId = objMainNode.SelectSingleNode("DL_blockid").InnerText
                        strLISCode = objMainNode.SelectSingleNode("blockid").InnerText
                    End If
                    If strNodeName = "slides" Then
                        strItemId = objMainNode.SelectSingleNode("DL_slideid").InnerText
                        strLISCode = objMainNode.SelectSingleNode("slideid").InnerText
                    End If
                    ' An entry with an empty id on either side is skipped and does not count as a
                    ' failure. A missing element throws instead.
                    If strItemId <> "" And strLISCode <> "" Then
                        ' Dropping the last character turns the plural collection name into the
                        ' item type: "specimens" becomes "specimen" and "cases" becomes "case".
                        If UpdateLISCode(Mid(strNodeName, 1, Len(strNodeName) - 1), strItemId, strLISCode) = False Then If bCorrectFile = True Then bCorrectFile = False
                    End If
                Next
            Next
            UpdateXMLLISCodes = bCorrectFile
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Function

    ''' <summary>
    ''' Used instead of AddItems when added items are turned into updates. It sends case elements to
    ''' PosUpdateAddedCase and the other three collections to PosUpdateAddedItems, and returns no
    ''' result, so failures only show in the error log.
    ''' </summary>
    Private Sub UpdateAddedItems(ByVal objRootNode As XmlNode)
        Dim strParameters As String = " using node '" & objRootNode.OuterXml & "'"
        Dim objNode As XmlNode

        Try
            For Each objNode In objRootNode.ChildNodes
                Select Case UCase(objNode.Name)
                    Case UCase("slides"), UCase("blocks"), UCase("specimens")
                        PosUpdateAddedItems(objNode)
                    Case UCase("case")
                        PosUpdateAddedCase(objNode)
                End Select
            Next

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)

        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Sub

    ''' <summary>
    ''' Builds SQL update statements for specimens, blocks or slides from an add element and hands
    ''' each statement to WriteSQLUpdateFile. Blocks also get stored-procedure calls for color and
    ''' printing.
    ''' </summary>
    Private Sub PosUpdateAddedItems(ByVal objRootNode As XmlNode)
        Dim strParameters As String = " using node '" & objRootNode.OuterXml & "'"
        Dim i As Integer
        Dim objNode As XmlNode

        Dim strCase, strSpecimen, strBlock, strSlide, strItemCode As String
        Dim strItemTable, strValue, strFieldUpdates As String
        Dim strLISPrinter, strLISExitBin As String
        Dim strColor As String
        Dim arrItemXMLFields() As String

        Try
            strCase = ""
            strSpecimen = ""
            strBlock = ""
            strSlide = ""
            strFieldUpdates = ""
            ' The exit bin falls back to "1" whenever none is given or the given value is rejected
            ' below.
            strLISExitBin = "1"
            strLISPrinter = ""
            strColor = ""
            strItemCode = ""

            ' arrFields and arrItemXMLFields are parallel by index. The element at position i
            ' fills the column at position i, so "liscode" (index 2) becomes SpecimenLISCode,
            ' BlockLISCode or SlideLISCode.
            Dim arrFields() = Split("shorttext,externalcode,liscode,notes", ",")

            Select Case UCase(objRootNode.Name)
                Case UCase("specimens")
                    arrItemXMLFields = Split("SpecimenShortText,SpecimenExternalCode,SpecimenLISCode,SpecimenComments", ",")
                    strItemTable = "specimen"
                Case UCase("blocks")
                    arrItemXMLFields = Split("BlockShortText,BlockExternalCode,BlockLISCode,BlockComments", ",")
                    strItemTable = "block"
                Case UCase("slides")
                    arrItemXMLFields = Split("SlideShortText,SlideExternalCode,SlideLISCode,SlideComments", ",")
                    strItemTable = "slide"
                Case Else
                    ' Any other node name leaves strItemTable empty, so the whole body is skipped
                    ' and nothing is written.
                    arrItemXMLFields = Split("", ",")
                    strItemTable = ""
            End Select

            If strItemTable <> "" Then

                strCase = objRootNode.Attributes("caseid").Value

                ' strSpecimen, strBlock and strSlide are not reset for each child. A child that
                ' omits one of them keeps the value from the previous child when its code is
                ' built.
                For Each objNode In objRootNode.ChildNodes
                    If CheckIfNodeExists(objNode, "specimenid") = True Then strSpecimen = objNode.SelectSingleNode("specimenid").InnerText
                    If CheckIfNodeExists(objNode, "blockid") = True Then strBlock = objNode.SelectSingleNode("blockid").InnerText
                    If CheckIfNodeExists(objNode, "slideid") = True Then strSlide = objNode.SelectSingleNode("slideid").InnerText

                    strFieldUpdates = ""
                    ' The WHERE clause uses the code that GetTPIDCode builds from the ids, not the
                    ' raw ids from the XML.
                    strItemCode = GetTPIDCode(strCase, strSpecimen, strBlock, strSlide)

                    For i = 0 To UBound(arrFields)

                        If CheckIfNodeExists(objNode, arrFields(i)) Then
                            strValue = objNode.SelectSingleNode(arrFields(i)).InnerText
                            ' shorttext is cut to its first 14 characters. "Left breast biopsy"
                            ' becomes "Left breast bi".
                            If arrFields(i) = "shorttext" Then strValue = Mid(strValue, 1, 14)

                            If strFieldUpdates = "" Then
                                ' Single quotes are doubled so that the value stays inside its SQL
                                ' string literal. For example, "O'Neil" is written as 'O''Neil'.
                                strFieldUpdates = "SET " & arrItemXMLFields(i) & " = '" & Replace(strValue, "'", "''") & "'"
                            Else
                                strFieldUpdates = strFieldUpdates & ", " & arrItemXMLFields(i) & " = '" & Replace(strValue, "'", "''") & "'"
                            End If
                            WriteTXTDebugFile("Field " & arrItemXMLFields(i) & " to be updated with '" & strValue & "' on " & strItemTable & " " & strItemCode)
                        End If
                    Next

                    ' For example, a specimen child with shorttext "Left breast biopsy" and
                    ' liscode "A1" gives UPDATE Specimens SET SpecimenShortText = 'Left breast
                    ' bi', SpecimenLISCode = 'A1' WHERE SpecimenCode = '<code>'; and no statement
                    ' is written when none of the four fields is present.
                    If strFieldUpdates <> "" Then
                        If UCase(objRootNode.Name) = UCase("specimens") Then strFieldUpdates = "UPDATE Specimens " & strFieldUpdates & " WHERE SpecimenCode = '" & Replace(strItemCode, "'", "''") & "';"
                        If UCase(objRootNode.Name) = UCase("blocks") Then strFieldUpdates = "UPDATE Blocks " & strFieldUpdates & " WHERE BlockCode = '" & Replace(strItemCode, "'", "''") & "';"
                        If UCase(objRootNode.Name) = UCase("slides") Then strFieldUpdates = "UPDATE Slides " & strFieldUpdates & " WHERE SlideCode = '" & Replace(strItemCode, "'", "''") & "';"
                        WriteSQLUpdateFile(strFieldUpdates)
                    End If

                    ' These values are reset for each block so that a color or printer from an
                    ' earlier block is not sent again.
                    If strItemTable = "block" Then
                        strLISPrinter = ""
                        strColor = ""
                        strLISExitBin = "1"
                        If CheckIfNodeExists(objNode, "color") = True Then
                            strColor = objNode.SelectSingleNode("color").InnerText
                            strFieldUpdates = "EXEC sp_LISUpdateBlockColor '" & Replace(strCase, "'", "''") & "','" & Replace(strSpecimen, "'", "''") & "','" & Replace(strBlock, "'", "''") & "','" & Replace(strColor, "'", "''") & "'"
                            WriteSQLUpdateFile(strFieldUpdates)
                        End If
                        If CheckIfNodeExists(objNode, "printer") = True Then
                            strLISPrinter = objNode.SelectSingleNode("printer").InnerText
                            ' exitbin is only read when a printer is given. Without a printer, no
                            ' print call is written and any exitbin is ignored.
                            If CheckIfNodeExists(objNode, "exitbin") = True Then
                                strLISExitBin = objNode.SelectSingleNode("exitbin").InnerText
                                If Not IsNumeric(strLISExitBin) Then
                                    strLISExitBin = "1"
                                Else
                                    ' The text is compared as a number. "0" and "4" fall back to
                                    ' "1", while "2.5" lies inside the range and is passed through
                                    ' unchanged.
                                    If (strLISExitBin < 1 Or strLISExitBin > 3) Then strLISExitBin = "1"
                                End If
                            End If
                            strFieldUpdates = "EXEC sp_LISPrintBlock '" & Replace(strCase, "'", "''") & "','" & Replace(strSpecimen, "'", "''") & "','" & Replace(strBlock, "'", "''") & "','" & Replace(strLISPrinter, "'", "''") & "','" & Replace(strLISExitBin, "'", "''") & "'"
                            WriteSQLUpdateFile(strFieldUpdates)
                        End If
                    End If
                Next
            End If

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one UPDATE Cases statement from the shorttext, externalcode and liscode elements of a
    ''' case element. Notes are not part of it.
    ''' </summary>
    Private Sub PosUpdateAddedCase(ByVal objRootNode As XmlNode)
        Dim strParameters As String = " using node '" & objRootNode.OuterXml & "'"
        Dim i As Integer

        Dim strCase As String
        Dim strValue, strFieldUpdates As String

        Try
            strCase = ""
            strFieldUpdates = ""
            strValue = ""

            ' Parallel arrays again: index 0 shorttext maps to CaseShortText, 1 externalcode to
            ' CaseExternalCode, and 2 liscode to CaseLISCode.
            Dim arrItemFields() = Split("shorttext,externalcode,liscode", ",")
            Dim arrItemXMLFields() = Split("CaseShortText,CaseExternalCode,CaseLISCode", ",")

            strCase = objRootNode.Attributes("caseid").Value
            strFieldUpdates = ""

            For i = 0 To UBound(arrItemFields)
                If CheckIfNodeExists(objRootNode, arrItemFields(i)) Then
                    strValue = objRootNode.SelectSingleNode(arrItemFields(i)).InnerText
                    If arrItemFields(i) = "shorttext" Then strValue = Mid(strValue, 1, 14)
                    If strFieldUpdates = "" Then
                        strFieldUpdates = "SET " & arrItemXMLFields(i) & " = '" & Replace(strValue, "'", "''") & "'"
                    Else
                        strFieldUpdates = strFieldUpdates & ", " & arrItemXMLFields(i) & " = '" & Replace(strValue, "'", "''") & "'"
                    End If
                    WriteTXTDebugFile("Field " & arrItemXMLFields(i) & " to be updated with '" & strValue & "' on case " & strCase)
                End If
            Next

            If strFieldUpdates <> "" Then
                ' LIKE with a trailing % matches every case code that starts with the caseid. A
                ' caseid of "S21" updates S21 and also S210 or S21-A.
                strFieldUpdates = "UPDATE Cases " & strFieldUpdates & " WHERE CaseCode LIKE '" & Replace(strCase, "'", "''") & "%' "
                WriteSQLUpdateFile(strFieldUpdates)
            End If

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" & strParameters)
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString & strParameters)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the external preprocessing script for a file when iPreProcess is 1. The node only
    ''' appears in the debug log.
    ''' </summary>
    Private Sub PreProcessNode(ByVal objRootNode As XmlNode, ByVal strFileName As String)
        Dim strParameters As String = " using node '" & objRootNode.OuterXml & "', strFileName '" & strFileName & "'"

        Try
            ' The arguments are "Preprocess", then strSuperULISAPath in double quotes, then the
            ' file name without quotes.
            If iPreProcess = 1 Then ExecuteScript(strSuperULISAScriptFile, "Preprocess " & Chr(34) & strSuperULISAPath & Chr(34) & " " & strFileName)

            If iDebug = 1 Then WriteTXTDebugFile("Debug: Executed procedure '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "' with xml '" & objRootNode.OuterXml & "' and file '" & strFileName & "'")
        Catch ex As Exception
            WriteTXTErrorFile("Error on '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "': " & ex.ToString)
        End Try
    End Sub

#Region "TPID Protocols XML Functions"

    ''' <summary>
    ''' Returns True when the file at strPath &amp; strFile has a status child of the ulisa root
    ''' whose value attribute is exactly "staining_finished".
    ''' </summary>
    Public Function CheckIfTPIDSlideStatusFinished(ByVal strPath As String, ByVal strFile As String) As Boolean
        Dim objListNode As XmlNode
        Try
            Dim doc As XmlDocument
            doc = New XmlDocument
            doc.XmlResolver = Nothing

            doc.Load(strPath & strFile)
            ' Only the lower-case root "ulisa" is matched here, unlike ParseXMLIncomingFile. A
            ' missing file or malformed XML throws, and the empty Catch returns False without
            ' logging anything.
            objListNode = doc.SelectSingleNode("ulisa/status[@value='staining_finished']")
            If objListNode Is Nothing Then
                CheckIfTPIDSlideStatusFinished = False
            Else
                CheckIfTPIDSlideStatusFinished = True
            End If

        Catch ex As Exception
        End Try
    End Function

#End Region
End Module
