' Keeps the in-memory list of scheduled emails and stores it as one XML file, whose path comes
' from the FileSettingsLocation setting and defaults to ScheduledEmails.xml in the app data
' folder. Load throws the list away, reads the file, and rebuilds each email by position from the
' child elements of the first ScheduledEmails element. Save renumbers the list, joins each email's
' ToXML between a header and a footer, and overwrites the same file. Load must run before Item,
' Add, Remove or Save, because only Load creates the collection; Count alone copes with that and
' returns 0.
Option Strict Off
Option Explicit On

Imports ElnetoShared
Imports System.Collections.ObjectModel

Namespace RecurringEmailShared

  Public Class CScheduledEmails


    ''' <summary>
    ''' Stays Nothing until Load, which replaces it with a new collection on every call.
    ''' </summary>
    Private m_scheduledEmails As Collection(Of CScheduledEmail) ' A collection of email templates

    ''' <summary>
    ''' The index is a zero-based position, not the email's ID; an index out of range throws from
    ''' the collection.
    ''' </summary>
    Public Function Item(ByVal index As Integer) As CScheduledEmail

      Return m_scheduledEmails.Item(index)

    End Function

    Public Function Count() As Integer

      If m_scheduledEmails Is Nothing Then Return 0
      Return m_scheduledEmails.Count

    End Function

    ''' <summary>
    ''' There is no duplicate or ID check; the new email keeps whatever ID it was given until Save
    ''' renumbers by position.
    ''' </summary>
    Public Function Add(ByVal scheduledEmail As CScheduledEmail) As Boolean

      m_scheduledEmails.Add(scheduledEmail)
      Return True

    End Function

    ''' <summary>
    ''' Only the first email with a matching ID is removed; the result is True whether or not a
    ''' match was found.
    ''' </summary>
    Public Function Remove(ByVal uniqueId As Integer) As Boolean

      Dim returnValue As Boolean = False 'assume the worst

      Dim i As Integer
      Dim scheduledEmail As CScheduledEmail

      For i = 0 To m_scheduledEmails.Count - 1
        scheduledEmail = m_scheduledEmails.Item(i)
        If scheduledEmail.ID = uniqueId Then
          ' Leaving the loop straight after RemoveAt matters: the loop bound was fixed at the old
          ' count, so going on would shift later items and run past the end.
          m_scheduledEmails.RemoveAt(i)
          Exit For
        End If
        scheduledEmail = Nothing
      Next i

      returnValue = True

      Return returnValue

    End Function

    Public Function Load() As Boolean

      If m_scheduledEmails IsNot Nothing Then m_scheduledEmails = Nothing

      m_scheduledEmails = New Collection(Of CScheduledEmail)

      ' Emails already loaded are not kept, so a failed read leaves an empty or partly filled
      ' list.
      Return LoadXMLFile()

    End Function

    Private Function LoadXMLFile() As Boolean
      On Error GoTo wrapItUp


      Dim returnValue As Boolean = False 'assume the worst as usual

      Dim xmlContent As String
      Dim XMLfullPath As String

      Dim defaultXMLPath As String
      ' The path is looked up the same way as in SaveXMLFile, so loading and saving use one file.
      defaultXMLPath = YSUtil_GetAppDataFolder(False) & "ScheduledEmails.xml"
      XMLfullPath = GetSetting(YSUtil_GetAppTitle(), m_section, "FileSettingsLocation", defaultXMLPath)

      ' An empty path setting returns False without reading; a missing file returns True with an
      ' empty list, and the next Save creates the file.
      If XMLfullPath <> "" Then
        If My.Computer.FileSystem.FileExists(XMLfullPath) Then
          WriteToLog("LoadXMLFile", "Fetching file from " & XMLfullPath)
          Dim reader As System.IO.StreamReader
          reader = New System.IO.StreamReader(XMLfullPath)
          xmlContent = reader.ReadToEnd()
          ' The XML file's folder is passed on so that templates can be looked for beside it.
          returnValue = ReadSettingsFromXML(xmlContent, System.IO.Path.GetDirectoryName(XMLfullPath))
          WriteToLog("LoadXMLFile", "Read settings successfully: " & returnValue)
          reader.Close()
          reader.Dispose()
          reader = Nothing
        Else
          returnValue = True
          WriteToLog("LoadXMLFile", "File " & XMLfullPath & " not found.  Creating anew...")
        End If
      End If

      Return returnValue
' Reached only on an error; it returns False unless ReadSettingsFromXML had already set the
' result.
wrapItUp:
      YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmail.LoadXMLFile")
      Return returnValue

    End Function

    Private Function ReadSettingsFromXML(ByVal theXMLString As String, _
                                         ByVal theNetworkLocation As String) As Boolean
      On Error GoTo wrapItUp


      Dim returnValue As Boolean = False 'assume the worst

      ' lineCounter marks progress for the error message: 4 before parsing, 12 once the XML has
      ' parsed, and 14 once an email's booleans have been read.
      Dim lineCounter As Integer = 4

      If theXMLString <> "" Then
        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.LoadXml(theXMLString)

        lineCounter = 12
        Dim xmlEmailsNodes As System.Xml.XmlNodeList
        ' Only the first ScheduledEmails element is used; if there is none, Item(0) is Nothing and
        ' the loop's access raises, which sends control to the handler.
        xmlEmailsNodes = xmlDoc.GetElementsByTagName("ScheduledEmails")

        Dim xmlEmailsNode As System.Xml.XmlNode
        xmlEmailsNode = xmlEmailsNodes.Item(0)

        Dim xmlEmailNode As System.Xml.XmlNode

        Dim i As Integer
        Dim j As Integer

        ' Each child is one email, and its ID is its position counted from 1, so the third child
        ' gets ID 3.
        For i = 1 To xmlEmailsNode.ChildNodes.Count
          xmlEmailNode = xmlEmailsNode.ChildNodes(i - 1)

          Dim scheduledEmail As CScheduledEmail
          scheduledEmail = New CScheduledEmail
          scheduledEmail.ID = i
          ' Fields are read by child position, not by name; child 0 is skipped, and reordering the
          ' elements shifts every field.
          scheduledEmail.Name = XMLDecode(xmlEmailNode.ChildNodes(1).InnerText)

          scheduledEmail.TemplateFilePath = XMLDecode(xmlEmailNode.ChildNodes(2).InnerText)
          ' Fallback for moved files: if C:\old\a.txt is missing and the XML sits in D:\share,
          ' D:\share\a.txt is used when it exists; otherwise the stored path is kept.
          If Not My.Computer.FileSystem.FileExists(scheduledEmail.TemplateFilePath) Then
            Dim templateFileName As String = System.IO.Path.GetFileName(scheduledEmail.TemplateFilePath)
            Dim newLocation As String = theNetworkLocation & System.IO.Path.DirectorySeparatorChar & templateFileName
            If My.Computer.FileSystem.FileExists(newLocation) Then
              scheduledEmail.TemplateFilePath = newLocation
            End If
          End If

          scheduledEmail.FirstSendDate = XMLDecode(xmlEmailNode.ChildNodes(3).InnerText)
          scheduledEmail.LastSentDate = XMLDecode(xmlEmailNode.ChildNodes(4).InnerText)
          ' CBool accepts text such as True or False; anything else raises and ends the load at
          ' this email.
          scheduledEmail.CancelledLastSend = CBool(xmlEmailNode.ChildNodes(5).InnerText)
          scheduledEmail.SeriesInfo = XMLDecode(xmlEmailNode.ChildNodes(6).InnerText)

          Dim sendTheseFiles As Collection(Of String)
          sendTheseFiles = New Collection(Of String)
          Dim xmlFileNode As System.Xml.XmlNode
          ' Child 7 holds one element per attached file, each decoded into the list in order; an
          ' empty element gives an empty list.
          xmlFileNode = xmlEmailNode.ChildNodes(7)
          Dim xmlFileNodes As System.Xml.XmlNodeList
          xmlFileNodes = xmlFileNode.ChildNodes
          Dim tempSendTheseFile As String
          For j = 0 To xmlFileNodes.Count - 1
            xmlFileNode = xmlFileNodes.Item(j)
            tempSendTheseFile = XMLDecode(xmlFileNode.InnerText)
            sendTheseFiles.Add(tempSendTheseFile)
          Next
          scheduledEmail.SendTheseFiles = sendTheseFiles

          scheduledEmail.SendThisFolder = XMLDecode(xmlEmailNode.ChildNodes(8).InnerText)
          scheduledEmail.DisplayBeforeSending = CBool(xmlEmailNode.ChildNodes(9).InnerText)
          scheduledEmail.OnlySendIfFileExists = CBool(xmlEmailNode.ChildNodes(10).InnerText)
          scheduledEmail.DeleteFilesAfterSend = CBool(xmlEmailNode.ChildNodes(11).InnerText)
          lineCounter = 14
          Dim sendUsingAccount As System.Xml.XmlNode
          ' The SendUsingAccount element is only checked for by name; its value is still read from
          ' position 12, and files without it get an empty account.
          sendUsingAccount = xmlEmailNode.Item("SendUsingAccount")
          If sendUsingAccount IsNot Nothing Then
            scheduledEmail.SendUsingAccount = xmlEmailNode.ChildNodes(12).InnerText
          Else
            scheduledEmail.SendUsingAccount = String.Empty
          End If
          m_scheduledEmails.Add(scheduledEmail)
          WriteToLog("ReadSettingsFromXML", "Loading unique Id: " & scheduledEmail.ID & " (" & scheduledEmail.Name & ")")
          scheduledEmail = Nothing
          xmlEmailNode = Nothing
        Next

        ' The next unique ID is stored as the count plus one, so three loaded emails store 4,
        ' which matches the numbering by position.
        SaveSetting(YSUtil_GetAppTitle(), m_section, "UniqueIdCounter", CStr(m_scheduledEmails.Count + 1))

      End If

      Return True
' Shows the progress marker and then the raw XML; emails added before the failure stay in the
' list, and False is returned.
wrapItUp:
      YSUtil_MsgBox("Error occurred at line " & CStr(lineCounter) & ".  Reason: " & Err.Description, _
                    MsgBoxStyle.OkOnly, "RecurringEmail.ReadSettingsFromXML")
      YSUtil_MsgBox("XML Contents:" & theXMLString, MsgBoxStyle.OkOnly, "RecurringEmail.ReadSettingsFromXML")
      Return returnValue

    End Function

    Public Function Save() As Boolean
      On Error GoTo wrapItUp

      Dim returnValue As Boolean = False 'assume the worst yet again

      Dim xmlHeader, xmlNested, xmlFooter As String

      ' The header is built by hand with Chr(34) quotes; the body is whatever each email's ToXML
      ' returns, with no separator added.
      xmlHeader = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?>" & vbNewLine
      xmlHeader = xmlHeader & "<ScheduledEmails>" & vbNewLine

      xmlNested = ""
      Dim scheduledEmail As CScheduledEmail
      Dim i As Integer

      For i = 0 To m_scheduledEmails.Count - 1
        scheduledEmail = m_scheduledEmails.Item(i)
        ' IDs are renumbered by position from 1, as Load numbers them, so they shift after a removal.
        scheduledEmail.ID = i + 1
        xmlNested = xmlNested & scheduledEmail.ToXML()
      Next

      xmlFooter = "</ScheduledEmails>"

      Dim xmlTotal As String

      xmlTotal = xmlHeader & xmlNested & xmlFooter

      ' The result is the write's result; the handler below runs only if building the string
      ' raises.
      Return SaveXMLFile(xmlTotal)
wrapItUp:
      YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmail.CScheduledEmails.Save")
      Return returnValue

    End Function

    Private Function SaveXMLFile(ByRef xmlContent As String) As Boolean
      On Error GoTo wrapItUp


      Dim xmlFullPath As String

      Dim defaultXMLPath As String = YSUtil_GetAppDataFolder(False) & "ScheduledEmails.xml"

      ' Resolved the same way as in LoadXMLFile.
      xmlFullPath = GetSetting(YSUtil_GetAppTitle(), m_section, "FileSettingsLocation", defaultXMLPath)

      WriteToLog("SaveXMLFile", "Saving file to " & xmlFullPath)
      Dim writer As System.IO.StreamWriter
      ' Append is False, so the whole file is replaced by the new content.
      writer = My.Computer.FileSystem.OpenTextFileWriter(xmlFullPath, False)

      writer.Write(xmlContent)

      writer.Flush()
      writer.Close()
      writer.Dispose()
      writer = Nothing

      Return True
' Err is cleared and False is returned, so callers learn of the failure only through the result
' and the message box.
wrapItUp:
      YSUtil_MsgBox("Warning: Could not write to file '" & xmlFullPath & "'.  Reason: " & Err.Description, MsgBoxResult.Ok, "RecurringEmail.SaveXMLFile")
      Err.Clear()
      Return False


    End Function

  End Class


End Namespace
