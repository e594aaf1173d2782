' Holds the names, defaults and helpers shared by the scheduled email code: the settings section
' and key names, timer constants, minimal XML entity encoding and decoding, and logging under the
' same section name.
Option Strict Off
Option Explicit On

Imports ElnetoShared


Namespace RecurringEmailShared

  Public Module GlobalShared


    Public Enum LateEmailSendOptions
      Never = 0
      Always = 1
    End Enum

    ''' <summary>
    ''' Serves as the settings section for loading and saving and as the log section, so changing it
    ''' moves all stored settings to a new section.
    ''' </summary>
    Public Const m_section As String = "RecurringEmail"
    Public Const m_friendlyName As String = "Schedule Recurring Email"

    Public Const m_prefTimerEnabled As String = "TimerEnabled"
    Public Const m_prefTimerInterval As String = "TimerInterval"
    Public Const m_prefRetryWaitTime As String = "RetryWaitTime"
    ''' <summary>
    ''' Matches the key that CScheduledEmails writes as the count plus one after each load.
    ''' </summary>
    Public Const m_prefUniqueIdCounter As String = "UniqueIdCounter"
    Public Const m_prefDoNotPrompt As String = "DoNotPrompt"
    Public Const m_prefLateEmailSendOptions As String = "LateEmailSendOptions"
    Public Const m_prefAutomaticBackupWanted As String = "AutomaticBackupWanted"
    Public Const m_prefForceHTML As String = "ForceHTML"

    Public Const m_oneMinuteInMilliseconds As Integer = 60000
    Public Const m_timerIntervalDefault As Integer = 5

    Public Const m_responseYes As Integer = 1
    Public Const m_responseNo As Integer = 2

    Public m_engine As ElnetoInterfaceEngine.IEngineAPI

    Public Function XMLEncode(ByVal expression As String) As String

      Dim result As String = expression
      ' Ampersands go first so that the & in entities added next is not escaped again: "a<b&c"
      ' becomes "a&lt;b&amp;c". Quotes are left as they are.
      result = Replace(result, "&", "&amp;")
      result = Replace(result, "<", "&lt;")
      result = Replace(result, ">", "&gt;")
      Return result

    End Function

    ''' <summary>
    ''' This reverses the three entities XMLEncode produces. Other entities are left as they are.
    ''' Ampersands come last, so "&amp;amp;lt;", the encoding of a literal "&amp;lt;", gives that back.
    ''' </summary>
    Public Function XMLDecode(ByVal expression As String) As String

      Dim result As String = expression
      result = Replace(result, "&lt;", "<")
      result = Replace(result, "&gt;", ">")
      result = Replace(result, "&amp;", "&")
      Return result

    End Function

    Public Sub WriteToLog(ByVal functionName As String, ByVal msg As String)

      ' A new CLog is made for each message, always under m_section.
      Dim log As New CLog
      With log
        .SaveMessage(m_section, functionName, msg, False)
      End With
      log = Nothing

    End Sub


  End Module


End Namespace
