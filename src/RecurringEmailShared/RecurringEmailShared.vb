' Keeps Outlook helpers that find or create a calendar folder whose appointments stand for
' scheduled emails, and reads those appointments to decide what is due next. The Outlook
' application passed to RecurringEmailShared_startup is held in a module field, and the lookups
' return Nothing or "None" until it is set. GetRecurringEmailCalendar resolves the folder from an
' EntryID kept with SaveSetting/GetSetting, calls CreateCalendar when none is stored, and caches
' the folder. GetMasterAppointments, GetNextAppointmentOccurrence and GetNextAppointment all reach
' the folder through it. An appointment whose body contains "Status: Sent" or "Status: Cancelled"
' is treated as already handled.
Option Strict Off
Option Explicit On

Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports ElnetoShared.CLog
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace RecurringEmailShared
Public Module RecurringEmailShared

    ' ***********************************************************************************************
    '   Constants
    ' ***********************************************************************************************

#Region "Constants"
    ''' <summary>
    ''' Section name used for every SaveSetting/GetSetting call here and as the section passed to
    ''' CLog.SaveMessage in WriteToLog.
    ''' </summary>
    Public Const m_section As String = "RecurringEmail"
    Public Const m_friendlyName As String = "Schedule Recurring Email"

    Public Const m_responseNo As Integer = 0
    Public Const m_responseYes As Integer = 1

    Public Const m_prefEnableExplorerButton As String = "EnableExplorerButton"
    Public Const m_prefEnableEditHotkey As String = "EnableEditHotkey"
    Public Const m_prefEditHotkeyKeystroke As String = "EditHotkeyKeystroke"
    ''' <summary>
    ''' Holds the EntryID string of the scheduling calendar. An empty value makes
    ''' GetRecurringEmailCalendar call CreateCalendar before it tries to open a folder.
    ''' </summary>
    Public Const m_prefCalendarEntryId As String = "CalendarEntryId"

    Public Const m_oldHotkeyKeystroke As String = "OldHotkeyKeystroke"
    Public Const m_prefDebug As String = "Debug"
    Public Const m_prefFirstTimeRun As String = "FirstTimeRun"

    Public Const m_key_email As String = "email: "
    Public Const m_key_displayEmail As String = "display email: "
    Public Const m_key_sendFile As String = "send file: "
    Public Const m_key_sendFolder As String = "send folder: "
    Public Const m_key_onlySendIfFileExists As String = "files exist: "
    Public Const m_key_deleteAfterSend As String = "delete after send: "

#End Region

    ' ***********************************************************************************************
    '   Private Constants
    ' ***********************************************************************************************

#Region "Private Constants"
    Private Const m_msgClearCache As String = "ClearCache"
    Private Const m_msgDisableSendButton As String = "DisableSendButton"
    Private Const m_msgEnableSendButton As String = "EnableSendButton"
    Private Const m_msgRefreshSettings As String = "RefreshSettings"
    Private Const m_msgRefreshHotkey As String = "RefreshHotkey"
    Private Const m_msgRefreshExplorerButton As String = "RefreshExplorerButton"
#End Region

    ' ***********************************************************************************************
    '   Public Globals
    ' ***********************************************************************************************

#Region "Public Globals"
    Public m_saveWanted As Boolean
#End Region

    ' ***********************************************************************************************
    '   Private Globals
    ' ***********************************************************************************************

#Region "Private Globals"
    ''' <summary>
    ''' Folder cache filled only by a successful GetRecurringEmailCalendar and emptied by
    ''' RecurringEmailShared_clear.
    ''' </summary>
    Private m_recurringEmailCalendar As Outlook.MAPIFolder
    Private m_olApp As Outlook.Application
    ''' <summary>
    ''' Sorted item list with recurrences expanded, built lazily by GetNextAppointment and reused
    ''' until cleared, so appointments added or edited later are not seen until it is dropped.
    ''' </summary>
    Private m_olRecurringItems As Outlook.Items
#End Region

    ''' <summary>
    ''' Must run before any lookup; every public lookup checks this field first or goes through
    ''' GetRecurringEmailCalendar, which does.
    ''' </summary>
    Sub RecurringEmailShared_startup(ByRef olApp As Outlook.Application)
        m_olApp = olApp
    End Sub

    ''' <summary>
    ''' Clears both caches before dropping the application, so no cached folder or item list
    ''' outlives the Outlook reference.
    ''' </summary>
    Sub RecurringEmailShared_free()
        RecurringEmailShared_clear()
        m_olApp = Nothing
    End Sub

    ''' <summary>
    ''' Drops only the item list and keeps the cached folder, so the next GetNextAppointment
    ''' re-sorts the items without resolving the EntryID again.
    ''' </summary>
    Sub RecurringEmailShared_clearCache()
        m_olRecurringItems = Nothing
    End Sub

    ''' <summary>
    ''' Dropping the folder as well makes the next GetRecurringEmailCalendar re-read the stored
    ''' EntryID, which is what picks up a calendar chosen after the cache was filled.
    ''' </summary>
    Sub RecurringEmailShared_clear()
        m_recurringEmailCalendar = Nothing
        m_olRecurringItems = Nothing
    End Sub

    ''' <summary>
    ''' First tries to add a "Scheduled Email" subfolder under the default calendar. If that fails
    ''' it reuses an existing subfolder of that name, and otherwise asks the user to pick a folder
    ''' until one that holds appointments is chosen or the picker is cancelled. The outcome reaches
    ''' callers only through the saved EntryID setting.
    ''' </summary>
    Public Sub CreateCalendar()

        On Error GoTo Err_Handler

        ' Progress marker included in the error message box, so a failure can be placed at a stage
        ' of the method.
        Dim lastLineNumber As Integer = 2
        Dim msg, title As String
        Dim userChoice As Boolean
        Dim entryId As String

        Dim olNS As Outlook.NameSpace
        Dim olDefaultCalendar As Outlook.MAPIFolder
        Dim olNewCalendar As Outlook.MAPIFolder
        Dim olExistingCalendar As Outlook.MAPIFolder

        olNS = m_olApp.GetNamespace("MAPI")
        lastLineNumber = 4
        olDefaultCalendar = olNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)

        ' From here on, errors no longer jump to Err_Handler. A failed Folders.Add leaves
        ' olNewCalendar as Nothing, and Err.Description still holds the reason that is logged
        ' further down.
        On Error Resume Next
        lastLineNumber = 6

        olNewCalendar = olDefaultCalendar.Folders.Add("Scheduled Email", Outlook.OlDefaultFolders.olFolderCalendar)
        lastLineNumber = 8
        If (olNewCalendar IsNot Nothing) Then
            SaveSetting(YSUtil_GetAppTitle(), m_section, m_prefCalendarEntryId, olNewCalendar.EntryID)
            WriteToLog("RefreshTimer.CreateCalendar", "Calendar successfully created: " & olNewCalendar.Name)
        Else

            ' Under Resume Next, a missing folder of this name leaves olExistingCalendar as
            ' Nothing instead of raising.
            olExistingCalendar = olDefaultCalendar.Folders.Item("Scheduled Email")
            If (olExistingCalendar IsNot Nothing) Then
                entryId = olExistingCalendar.EntryID
                olExistingCalendar = Nothing
                If (entryId <> "") Then
                    SaveSetting(YSUtil_GetAppTitle(), m_section, m_prefCalendarEntryId, entryId)
                    ' Returns straight away once an existing folder is recorded, before the SSMAPI
                    ' Cleanup call further down.
                    Exit Sub
                End If
            End If

            WriteToLog("RefreshTimer.CreateCalendar", "Failed to create calendar: " & Err.Description)

            MsgBox("Warning: Could not create Schedule calendar.  Please create one now by using the 'New' button on the next screen." _
            + "  Be sure that the new calendar accepts Appointment Items, not the default Mail Items.", vbOKOnly, m_friendlyName)
            userChoice = True
            ' Repeats only while the user picks folders of the wrong item type; cancelling the
            ' picker ends the loop without saving anything.
            While userChoice
                olNewCalendar = Nothing
                olNewCalendar = olNS.PickFolder
                If (olNewCalendar IsNot Nothing) Then


                    ' Only a folder whose default item type is appointments is accepted, because
                    ' the scheduling reads rely on appointment members such as Start and
                    ' recurrence state.
                    If (olNewCalendar.DefaultItemType = Outlook.OlItemType.olAppointmentItem) Then
                        WriteToLog("RefreshTimer.CreateCalendar", "Successfully manually created calendar: " & olNewCalendar.Name)
                        SaveSetting(YSUtil_GetAppTitle(), m_section, m_prefCalendarEntryId, olNewCalendar.EntryID)
                        userChoice = False
                    Else
                        If (olNewCalendar.DefaultItemType = Outlook.OlItemType.olMailItem) Then
                            WriteToLog("RefreshTimer.CreateCalendar", "Create calendar '" & olNewCalendar.Name & "' has wrong type: Mail Items")
                        Else
                            WriteToLog("RefreshTimer.CreateCalendar", "Create calendar '" & olNewCalendar.Name & "' has wrong type: " & olNewCalendar.DefaultItemType)
                        End If

                        MsgBox("The created calendar will not accept appointments by default.  Please create another calendar. " _
                               & " This time, be sure that the 'Folder contains:' box reads 'Appointment Items', not Mail Items.")
                    End If
                Else
                    WriteToLog("RefreshTimer.CreateCalendar", "User cancelled out of creating a calendar.")
                    MsgBox("Warning: You cannot schedule emails until a calendar has been created.  You can create one by going to Advanced Options and selecting 'Change'.")
                    userChoice = False
                End If
            End While
        End If

        lastLineNumber = 10
        olNewCalendar = Nothing
        olDefaultCalendar = Nothing
        olNS = Nothing

        Dim objSSMAPI As Object
        ' Late-bound COM object created by its ProgID; Cleanup is called after this method's
        ' Outlook references have been set to Nothing.
        objSSMAPI = CreateObject("SSOutlook.SSMAPIUtils")
        objSSMAPI.Cleanup()


        ' release memory for SSMAPI object
        objSSMAPI = Nothing

        ' Clears any error left over from the Resume Next section so it does not remain in Err
        ' after this method returns.
        Err.Clear()

        Exit Sub
Err_Handler:
        msg = "Error occurred.  LastLineNumber: " & lastLineNumber & "; Reason: " & Err.Description
        YSUtil_MsgBox(msg, vbOKOnly, "RecurringEmail.CreateCalendar")
        olNewCalendar = Nothing
        olDefaultCalendar = Nothing
        olNS = Nothing
        Err.Clear()

    End Sub ' CreateCalendar

    ''' <summary>
    ''' Returns the cached folder when there is one. Otherwise it reads the stored EntryID, running
    ''' CreateCalendar first when it is empty, and opens the folder with GetFolderFromID. It returns
    ''' Nothing when the application is unset, when no EntryID exists even after CreateCalendar, or
    ''' when the ID no longer resolves, and only a successful lookup is cached.
    ''' </summary>
    Public Function GetRecurringEmailCalendar() As Outlook.MAPIFolder
        Dim msg As String
        Dim entryId As String
        Dim olNS As Outlook.NameSpace
        Dim olCalendar As Outlook.MAPIFolder
        Dim retVal As Outlook.MAPIFolder = Nothing


        If (m_olApp Is Nothing) Then
            Return retVal
        End If

        On Error GoTo Err_Handler
        Dim lastLineNumber As Integer = 2


        If (m_recurringEmailCalendar Is Nothing) Then
            lastLineNumber = 4
            entryId = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefCalendarEntryId, "")

            If (entryId = "") Then
                lastLineNumber = 6
                CreateCalendar()
                lastLineNumber = 8
                ' Read again because CreateCalendar reports its result only by saving this
                ' setting.
                entryId = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefCalendarEntryId, "")

                lastLineNumber = 10
                If (entryId = "") Then
                    Return retVal
                End If
            End If

            lastLineNumber = 12

            ' If we fail to get the default calendar, it's likely because the user didn't create one.  We'll respect this fact
            ' and just set the scheduler to nothing.

            olNS = m_olApp.GetNamespace("MAPI")
            lastLineNumber = 14
            ' A stale EntryID, such as one for a deleted folder, then yields Nothing quietly
            ' instead of an error box.
            On Error Resume Next
            olCalendar = olNS.GetFolderFromID(entryId)
            lastLineNumber = 16
            If (olCalendar Is Nothing) Then
                lastLineNumber = 18
                Return retVal
            End If
            lastLineNumber = 22
            On Error GoTo Err_Handler

            retVal = olCalendar
            lastLineNumber = 24
            m_recurringEmailCalendar = olCalendar
            lastLineNumber = 26
            olCalendar = Nothing
            lastLineNumber = 28
            olNS = Nothing
        Else
            lastLineNumber = 30

            retVal = m_recurringEmailCalendar

        End If
        ' This explicit Return keeps the normal path from falling into Err_Handler and showing an
        ' error box.
        Return retVal
Err_Handler:
        msg = "Error occurred.  LastLineNumber: " & lastLineNumber & "; Reason: " & Err.Description
        YSUtil_MsgBox(msg, vbOKOnly, "RecurringEmail.GetRecurringEmailCalendar")
        Return retVal
    End Function ' GetRecurringEmailCalendar

    ''' <summary>
    ''' Builds one entry per scheduled email: each recurring master, plus the first non-recurring
    ''' appointment seen for each subject. It returns Nothing when the application or calendar is
    ''' unavailable, and an empty Collection when the calendar has no appointments. For example, two
    ''' single "Report" appointments and one weekly series give two entries.
    ''' </summary>
    Public Function GetMasterAppointments() As Microsoft.VisualBasic.Collection
        Dim lastLineNumber As Integer
        Dim i As Integer
        Dim msg As String
        Dim subject As String
        Dim olSubjects As System.Collections.Specialized.StringCollection
        Dim desc As String
        Dim retVal As Collection = Nothing

        If (m_olApp Is Nothing) Then
            Return retVal
        End If

        On Error GoTo Err_Handler

        lastLineNumber = 2

        olSubjects = New System.Collections.Specialized.StringCollection

        Dim olMasterAppt As Outlook.AppointmentItem
        Dim olAppt As Object
        Dim olAppts As Outlook.Items
        Dim olMasterAppointments As Collection

        Dim olRecurringEmailCalendar As Outlook.MAPIFolder
        olRecurringEmailCalendar = GetRecurringEmailCalendar()
        lastLineNumber = 4
        If (olRecurringEmailCalendar IsNot Nothing) Then
            lastLineNumber = 6
            olMasterAppointments = New Collection
            lastLineNumber = 8
            olAppts = olRecurringEmailCalendar.Items
            lastLineNumber = 10
            ' With recurrences left unexpanded, a series appears once as its master instead of
            ' once per occurrence.
            olAppts.IncludeRecurrences = False
            lastLineNumber = 12

            For i = 1 To olAppts.Count
                lastLineNumber = 14
                olAppt = olAppts.Item(i)

                lastLineNumber = 16
                ' Items of any other type, such as mail, are skipped without an error.
                If (OutlookTypeName(olAppt) = "AppointmentItem") Then

                    ' If we can't set olMasterAppt to olAppt, that means that we don't yet have the subject of this
                    ' appointment cached.
                    On Error Resume Next
                    ' The assignment is tried twice with DoEvents between the attempts. Any error
                    ' text is kept in desc, and if both attempts fail, olMasterAppt stays Nothing
                    ' because it is reset at the end of each pass.
                    olMasterAppt = olAppt
                    System.Windows.Forms.Application.DoEvents()
                    olMasterAppt = olAppt
                    desc = Err.Description
                    Err.Clear()

                    If (olMasterAppt IsNot Nothing) Then
                        If (olMasterAppt.RecurrenceState = Outlook.OlRecurrenceState.olApptMaster) Then
                            lastLineNumber = 18
                            olMasterAppointments.Add(olMasterAppt)
                            lastLineNumber = 20
                        ElseIf (olMasterAppt.RecurrenceState = Outlook.OlRecurrenceState.olApptNotRecurring) Then
                            lastLineNumber = 21
                            subject = olMasterAppt.Subject

                            ' Exact-subject duplicates among non-recurring appointments are
                            ' dropped, so a later single appointment with the same subject never
                            ' appears in the result.
                            If (Not olSubjects.Contains(subject)) Then
                                olMasterAppointments.Add(olMasterAppt)
                                olSubjects.Add(subject)
                            End If
                        Else
                            ' olMasterAppt.RecurrenceState is olApptException (we're in an exception and we don't want to
                            ' add the exception.) or olApptOccurrence (meaning we already have the master cached).
                            ' In each of these cases, we don't want to add anything to the collection.
                        End If
                    Else
                        ' couldn't figure out that this was an appointment
                        msg = "Error occurred setting olAppt.  TypeName: " & OutlookTypeName(olAppt) & ";  Reason: " & desc
                        YSUtil_MsgBox(msg, vbOKOnly, "RecurringEmail.GetMasterAppointments")
                    End If
                    On Error GoTo Err_Handler
                    olMasterAppt = Nothing
                End If
                lastLineNumber = 22
                olAppt = Nothing
            Next i
            lastLineNumber = 24
            retVal = olMasterAppointments
            lastLineNumber = 26
            olAppts = Nothing
        End If
        olRecurringEmailCalendar = Nothing
        Return retVal
Err_Handler:
        msg = "Error Occurred.  LastLineNumber: " & lastLineNumber & "; Reason: " & Err.Description
        YSUtil_MsgBox(msg, vbOKOnly, "RecurringEmail.GetMasterAppointments")
        ' Stage 16 means the failure came around the type check, so the item's type and subject
        ' are shown as well.
        If (lastLineNumber = 16) Then
            msg = "Type: " & OutlookTypeName(olAppt)
            YSUtil_MsgBox(msg, MsgBoxResult.Ok, "RecurringEmail.GetMasterAppointments")
            If (olMasterAppt IsNot Nothing) Then
                msg = "Subject: " & olMasterAppt.Subject
                YSUtil_MsgBox(msg, MsgBoxResult.Ok, "RecurringEmail.GetMasterAppointments")
            End If
        End If
        Return retVal
    End Function ' GetMasterAppointments

    ''' <summary>
    ''' Scans calendar items that start after today, sorted by start time with recurrences expanded,
    ''' and matches them to the given master by subject. It returns the start of the first match
    ''' that has no status text, "Finished" or "Cancelled" when the last match it checked had that
    ''' status, or "None" when nothing matched. olMasterAppt is late-bound and must support
    ''' GetRecurrencePattern.
    ''' </summary>
    Public Function GetNextAppointmentOccurrence(ByRef olMasterAppt As Object) As String

        Dim olAppt As Object
        Dim occurrenceIndex As Integer

        On Error GoTo Err_Handler

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Dim i As Integer
        Dim count As Integer
        Dim latestValidTime As Date
        Dim retVal As String = "None"
        Dim body As String
        Dim lastLineNumber As Integer = 2

        Dim olRecurringEmailCalendar As Outlook.MAPIFolder
        Dim olRecurringItems As Outlook.Items = Nothing
        olRecurringEmailCalendar = GetRecurringEmailCalendar()

        lastLineNumber = 4
        If (olRecurringEmailCalendar IsNot Nothing) Then
            With olRecurringEmailCalendar.Items
                ' Outlook expands recurrences only in an Items collection sorted by [Start], so
                ' the sort must come before IncludeRecurrences is set.
                .Sort("[Start]", False)
                .IncludeRecurrences = True
                ' The sorted, restricted collection is kept here only. GetNextAppointment's cache
                ' in m_olRecurringItems must keep the whole calendar, overdue entries included.
                olRecurringItems = .Restrict("[Start] > '" & Today & "'")
            End With
        End If

        olRecurringEmailCalendar = Nothing
        lastLineNumber = 6
        If (olRecurringItems IsNot Nothing) Then
            Dim olRecurPattern As Outlook.RecurrencePattern
            ' Caps the scan at one year ahead, so a series with no end date does not make the loop
            ' run through every future occurrence.
            latestValidTime = DateAdd(DateInterval.Year, 1, Now)

            Dim earliestValidTime As Date = DateAdd(DateInterval.Day, -14, Now)
            Dim occurrences As Integer

            lastLineNumber = 7
            With olRecurringItems
                lastLineNumber = 8
                occurrences = 0
                count = .Count
                If count > 0 Then

                    lastLineNumber = 10
                    olRecurPattern = olMasterAppt.GetRecurrencePattern()

                    lastLineNumber = 12
                    ' A pattern that ended before today sets count to 0, so the loop is skipped
                    ' and the result stays "None". A pattern with an end date caps how many
                    ' matches are examined.
                    If Not olRecurPattern.NoEndDate Then

                        lastLineNumber = 14
                        If (olRecurPattern.PatternEndDate < Today) Then
                            count = 0
                        Else
                            occurrences = olRecurPattern.Occurrences
                            occurrenceIndex = 0
                        End If

                    End If

                    olRecurPattern = Nothing
                End If

                lastLineNumber = 16
                For i = 1 To count
                    On Error Resume Next
                    ' Reading past the end of an expanded collection can fail or return Nothing,
                    ' and either case ends the loop.
                    olAppt = .Item(i)
                    On Error GoTo Err_Handler

                    If (olAppt Is Nothing) Then
                        Exit For
                    End If

                    If (OutlookTypeName(olAppt) = "AppointmentItem") Then
                        lastLineNumber = 18
                        If olAppt.Start > earliestValidTime Then
                            lastLineNumber = 20

                            If olAppt.Subject = olMasterAppt.Subject Then
                                lastLineNumber = 21

                                On Error Resume Next
                                body = olAppt.Body
                                System.Windows.Forms.Application.DoEvents()
                                body = olAppt.Body
                                On Error GoTo Err_Handler

                                lastLineNumber = 22
                                ' For example, if the first two weekly occurrences contain
                                ' "Status: Sent" and the third has no status, the result goes
                                ' "Finished", "Finished", and then becomes the third occurrence's
                                ' start, which ends the loop.
                                Dim startIndex1 As Integer = InStr(1, body, "Status: Sent", vbBinaryCompare)
                                Dim startIndex2 As Integer = InStr(1, body, "Status: Cancelled", vbBinaryCompare)
                                If startIndex1 <> 0 Then
                                    retVal = "Finished"
                                ElseIf startIndex2 <> 0 Then
                                    retVal = "Cancelled"
                                Else
                                    retVal = olAppt.Start
                                    olAppt = Nothing
                                    Exit For
                                End If

                                ' Counts only matches that carry a status. With a three-occurrence
                                ' pattern and all three sent, the loop stops after the third and
                                ' returns "Finished".
                                If occurrences > 0 Then
                                    occurrenceIndex = occurrenceIndex + 1
                                    If occurrenceIndex >= occurrences Then Exit For
                                End If

                            End If
                        End If

                        ' Any appointment past the one-year horizon ends the scan, because later
                        ' items in this start-sorted list are later still.
                        If olAppt.Start > latestValidTime Then
                            Exit For
                        End If
                    End If
                    olAppt = Nothing

                Next i

                olAppt = Nothing
            End With
        End If

        olRecurringEmailCalendar = Nothing
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Return retVal
Err_Handler:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Dim title, msg As String
        msg = "Error Occurred.  LastLineNumber: " & lastLineNumber & ";  Reason: " & Err.Description
        title = "RecurringEmail.GetNextAppointmentOccurrence"
        YSUtil_MsgBox(msg, vbOKOnly, title)

        Return retVal

    End Function ' GetNextAppointmentOccurrence

    ''' <summary>
    ''' Returns the first appointment, in start order with recurrences expanded, that begins within
    ''' the last 14 days or later and whose body has neither status marker. It returns Nothing when
    ''' none is found within a year or the calendar is unavailable. Start and Body are read through
    ''' a late-bound SSOutlook.SSSafeAppointmentItem wrapper, but the raw Outlook item is what gets
    ''' returned.
    ''' </summary>
    Public Function GetNextAppointment() As Object
        On Error GoTo Err_Handler

        Dim retval As Object = Nothing
        Dim i As Integer
        Dim upperBound As Date
        Dim body As String
        Dim desc As String
        Dim lastLineNumber As Integer = 2
        Dim title, msg As String
        Dim item As Object

        Dim lowerBound As Date
        Dim startIndex1 As Integer
        Dim startIndex2 As Integer

        Dim smartAppt As Object

        WriteToLog("GetNextAppointment", "Entering GetNextAppointment")

        ' The list is built on first use and then kept; RecurringEmailShared_clearCache forces it
        ' to be rebuilt.
        If (m_olRecurringItems Is Nothing) Then
            WriteToLog("GetNextAppointment", "Fetching Recurring Email Calendar")
            Dim olRecurringEmailCalendar As Outlook.MAPIFolder
            olRecurringEmailCalendar = GetRecurringEmailCalendar()
            WriteToLog("GetNextAppointment", "Fetched Recurring Email Calendar")
            lastLineNumber = 4
            If (olRecurringEmailCalendar IsNot Nothing) Then
                lastLineNumber = 6

                Dim olRecurringItemsSorted As Outlook.Items
                olRecurringItemsSorted = olRecurringEmailCalendar.Items
                lastLineNumber = 8

                ' Sorted by [Start] before IncludeRecurrences is set, for the same reason as in
                ' GetNextAppointmentOccurrence.
                olRecurringItemsSorted.Sort("[Start]", False)
                lastLineNumber = 10
                olRecurringItemsSorted.IncludeRecurrences = True
                lastLineNumber = 12
                m_olRecurringItems = olRecurringItemsSorted
                lastLineNumber = 14
                olRecurringItemsSorted = Nothing
            End If
            olRecurringEmailCalendar = Nothing
        End If

        If (m_olRecurringItems IsNot Nothing) Then
            upperBound = DateAdd(DateInterval.Year, 1, Now)
            ' Unsent items up to two weeks old are still returned. For example, on the 15th an
            ' unsent item dated the 5th is returned ahead of anything later.
            lowerBound = DateAdd(DateInterval.Day, -14, Now)

            lastLineNumber = 16
            WriteToLog("GetNextAppointment", "RecurringItems.Count: " & m_olRecurringItems.Count)
            For i = 1 To m_olRecurringItems.Count
                lastLineNumber = 18

                ' in the case of an open recurring appointment (e.g. no end date specified in recurring appointment)
                ' the RecurringItems Count will be 1
                ' iterating through this could take years
                On Error Resume Next
                item = m_olRecurringItems.Item(i)
                On Error GoTo Err_Handler
                If (item Is Nothing) Then
                    Exit For
                End If

                If (OutlookTypeName(item) = "AppointmentItem") Then

                    smartAppt = CreateObject("SSOutlook.SSSafeAppointmentItem")
                    ' The wrapper is given the raw item, and its Start and Body are what the
                    ' checks below read.
                    smartAppt.item = item


                    lastLineNumber = 24
                    If smartAppt.Start > lowerBound Then
                        lastLineNumber = 26

                        On Error Resume Next
                        body = smartAppt.Body
                        ' force OL to resolve the accessor
                        System.Windows.Forms.Application.DoEvents()
                        body = smartAppt.Body
                        On Error GoTo Err_Handler

                        lastLineNumber = 27
                        startIndex1 = InStr(1, body, "Status: Sent", vbBinaryCompare)
                        startIndex2 = InStr(1, body, "Status: Cancelled", vbBinaryCompare)

                        ' this appointment has already been sent when startIndex <> 0
                        If (startIndex1 = 0) Then

                            ' we don't want to stop the while loop just because we have a cancelled email.
                            ' all other emails come alphabetically preceding "Cancelled:" and 
                            ' this email would halt the loop as the next email sent.
                            If (startIndex2 <> 0) Then
                                GoTo ContinueLooping
                            Else
                                retval = item
                                smartAppt = Nothing
                                item = Nothing
                                Exit For
                            End If
                        End If

ContinueLooping:

                        lastLineNumber = 28
                        ' Sent and cancelled items both reach this check, which stops the scan
                        ' once start times pass the one-year bound.
                        If item.Start > upperBound Then
                            lastLineNumber = 30
                            Exit For
                        End If
                    End If
                    smartAppt = Nothing
                End If
                item = Nothing
                lastLineNumber = 32
            Next i
            WriteToLog("GetNextAppointment", "Finished looping through recurring items")
            item = Nothing
        End If

        Return retval
Err_Handler:

        ' Stage 24 means reading Start through the wrapper failed, so the raw item's fields are
        ' written to the log to identify the appointment.
        If (lastLineNumber = 24) Then
            desc = "Error Occurred handling type '" & OutlookTypeName(item) & "'.  Last line number: " & lastLineNumber _
                    & ";  Reason: " & Err.Description
            YSUtil_MsgBox(desc, vbOKOnly, "RecurringEmail.GetNextAppointment")
            Err.Clear()
            WriteToLog("GetNextAppointment_Handler", desc)
            WriteToLog("GetNextAppointment_Handler", "Subject: " & item.Subject)
            WriteToLog("GetNextAppointment_Handler", "Start: " & item.Start)
            WriteToLog("GetNextAppointment_Handler", "End: " & item.End)
            WriteToLog("GetNextAppointment_Handler", "Message Class: " & item.MessageClass)
            WriteToLog("GetNextAppointment_Handler", "Body: " & item.Body)
        Else
            desc = "Error Occurred.  Last line number: " & lastLineNumber _
                    & ";  Reason: " & Err.Description
            YSUtil_MsgBox(desc, vbOKOnly, "RecurringEmail.GetNextAppointment")
        End If

        Return retval

    End Function ' GetNextAppointment

    ''' <summary>
    ''' Creates a new CLog for each message and saves it under m_section, with the caller's title as
    ''' the message label.
    ''' </summary>
    Public Sub WriteToLog(ByRef title As String, ByRef msg As String)

        Dim log As New CLog
        log.SaveMessage(m_section, title, msg, False)
        log = Nothing
    End Sub

End Module
End Namespace
