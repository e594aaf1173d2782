' Stand-in for Outlook (Microsoft.Office.Interop.Outlook), a host program that can't be had here:
' only the members that RecurringEmail calls. A template is a text file of header lines ("To: ",
' "Subject: ", optionally "Format: HTML"), a blank line and the body. Send writes the message as a
' text file into the outbox folder, and Display prints the same text to standard output.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' Only plain and HTML are defined here, with Outlook's values for them; Outlook's enumeration
    ''' also has olFormatUnspecified (0) and olFormatRichText (3).
    ''' </summary>
    Public Enum OlBodyFormat
        olFormatPlain = 1
        olFormatHTML = 2
    End Enum

    ''' <summary>
    ''' Only olDiscard is defined here; Outlook also has olSave (0) and olPromptForSave (2).
    ''' </summary>
    Public Enum OlInspectorClose
        olDiscard = 1
    End Enum

    Public Class Application

        Private m_outboxFolder As String
        Private m_session As [NameSpace]

        ''' <summary>
        ''' Sent messages go into outboxFolder. The accounts are SMTP addresses, the first of them the
        ''' default one.
        ''' </summary>
        Public Sub New(ByVal outboxFolder As String, ByVal ParamArray accounts() As String)
            m_outboxFolder = outboxFolder
            Directory.CreateDirectory(outboxFolder)
            m_session = New [NameSpace]
            For Each address As String In accounts
                m_session.Accounts.Add(New Account(address))
            Next
        End Sub

        Public ReadOnly Property Session() As [NameSpace]
            Get
                Return m_session
            End Get
        End Property

        ''' <summary>
        ''' The type argument is ignored here and the one session always comes back; in Outlook,
        ''' "MAPI" is the only supported type.
        ''' </summary>
        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Return m_session
        End Function

        Public Function CreateItemFromTemplate(ByVal templatePath As String) As MailItem
            RefuseWhileDialogIsOpen()
            Dim item As New MailItem(Me)
            Dim lines() As String = File.ReadAllLines(templatePath)
            Dim i As Integer = 0
            Do While i < lines.Length AndAlso lines(i) <> ""
                If lines(i).StartsWith("To: ") Then item.To = lines(i).Substring(4)
                If lines(i).StartsWith("Subject: ") Then item.Subject = lines(i).Substring(9)
                If lines(i) = "Format: HTML" Then item.BodyFormat = OlBodyFormat.olFormatHTML
                i += 1
            Loop
            Dim body As String = String.Join(Environment.NewLine, lines, Math.Min(i + 1, lines.Length), Math.Max(lines.Length - i - 1, 0))
            If item.BodyFormat = OlBodyFormat.olFormatHTML Then item.HtmlBody = body Else item.Body = body
            Return item
        End Function

        ''' <summary>
        ''' Outlook refuses to work while a modal dialog box of its process is open.
        ''' </summary>
        Friend Sub RefuseWhileDialogIsOpen()
            For Each openForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                If openForm.Modal Then Throw New COMException("A dialog box is open. Close it and try again.")
            Next
        End Sub

        Friend Sub Deliver(ByVal message As String)
            Dim number As Integer = 1
            Do While File.Exists(Path.Combine(m_outboxFolder, "Message" & number & ".txt"))
                number += 1
            Loop
            File.WriteAllText(Path.Combine(m_outboxFolder, "Message" & number & ".txt"), message)
        End Sub

    End Class

    Public Class [NameSpace]

        Private m_accounts As New Accounts

        Public ReadOnly Property Accounts() As Accounts
            Get
                Return m_accounts
            End Get
        End Property

        ''' <summary>
        ''' Messages are delivered when they are sent, so there is nothing left to send or receive.
        ''' </summary>
        Public Sub SendAndReceive(ByVal showProgressDialog As Boolean)
        End Sub

    End Class

    Public Class Accounts
        Inherits System.Collections.ObjectModel.Collection(Of Account)
    End Class

    Public Class Account

        Private m_smtpAddress As String

        Public Sub New(ByVal smtpAddress As String)
            m_smtpAddress = smtpAddress
        End Sub

        Public ReadOnly Property SmtpAddress() As String
            Get
                Return m_smtpAddress
            End Get
        End Property

    End Class

    Public Class MailItem

        Private m_application As Application
        Private m_attachments As New Attachments

        Friend Sub New(ByVal theApplication As Application)
            m_application = theApplication
        End Sub

        Public Property [To]() As String = ""
        Public Property Subject() As String = ""
        Public Property Body() As String = ""
        Public Property HtmlBody() As String = ""
        Public Property BodyFormat() As OlBodyFormat = OlBodyFormat.olFormatPlain
        Public Property SendUsingAccount() As Account

        Public ReadOnly Property Recipients() As Recipients
            Get
                Return New Recipients(Me.To)
            End Get
        End Property

        Public ReadOnly Property Attachments() As Attachments
            Get
                Return m_attachments
            End Get
        End Property

        Public ReadOnly Property GetInspector() As Inspector
            Get
                Return New Inspector(Me)
            End Get
        End Property

        Public Sub Display()
            Console.WriteLine(MessageText())
        End Sub

        Public Sub Send()
            m_application.RefuseWhileDialogIsOpen()
            m_application.Deliver(MessageText())
        End Sub

        Private Function MessageText() As String
            Dim text As New StringBuilder
            Dim from As Account = SendUsingAccount
            If from Is Nothing AndAlso m_application.Session.Accounts.Count > 0 Then from = m_application.Session.Accounts(0)
            text.AppendLine("From: " & If(from Is Nothing, "", from.SmtpAddress))
            text.AppendLine("To: " & Me.To)
            text.AppendLine("Subject: " & Subject)
            For Each attached As Attachment In m_attachments
                text.AppendLine("Attachment: " & attached.PathName)
            Next
            text.AppendLine()
            text.Append(If(BodyFormat = OlBodyFormat.olFormatHTML, HtmlBody, Body))
            Return text.ToString()
        End Function

    End Class

    Public Class Recipients

        Private m_addresses() As String

        Friend Sub New(ByVal toLine As String)
            m_addresses = toLine.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        End Sub

        ''' <summary>
        ''' True when every recipient is a full address.
        ''' </summary>
        Public Function ResolveAll() As Boolean
            ' Outlook resolves each recipient against its address books; this stub only checks
            ' that every semicolon-separated entry contains an @.
            For Each address As String In m_addresses
                If Not address.Contains("@") Then Return False
            Next
            Return True
        End Function

    End Class

    Public Class Attachments
        Inherits System.Collections.ObjectModel.Collection(Of Attachment)

        Public Overloads Function Add(ByVal source As String) As Attachment
            If Not File.Exists(source) Then Throw New COMException("Cannot find this file. Verify the path and file name are correct.")
            Dim attached As New Attachment(Path.GetFullPath(source))
            MyBase.Add(attached)
            Return attached
        End Function

    End Class

    Public Class Attachment

        Friend ReadOnly PathName As String

        Friend Sub New(ByVal source As String)
            PathName = source
        End Sub

    End Class

    Public Class Inspector

        Private m_item As MailItem

        Friend Sub New(ByVal item As MailItem)
            m_item = item
        End Sub

        Public ReadOnly Property CurrentItem() As Object
            Get
                Return m_item
            End Get
        End Property

        ''' <summary>
        ''' The stand-in opens no window for an item, so closing its inspector leaves nothing to do.
        ''' </summary>
        Public Sub Close(ByVal saveMode As OlInspectorClose)
        End Sub

    End Class

    Public Class Explorer
    End Class

End Namespace
