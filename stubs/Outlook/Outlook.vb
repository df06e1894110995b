' Stand-in for Outlook (no COM here): CreateObject("Outlook.Application") finds this class by its
' full name. Only the members that CMessageProcessor calls. A message file is a MIME message,
' read and written by MimeKit; the inbox is the folder of message files that the environment
' variable OUTLOOK_STUB_INBOX names.
Imports System.IO
Imports MimeKit

Public Class Application
    Public ReadOnly Property Version As String = "16.0.0.0"
    Public ReadOnly Property Session As New [NameSpace]

    Public Sub Quit()
    End Sub
End Class

Public Class [NameSpace]
    Public Function OpenSharedItem(ByVal Path As String) As MailItem
        Return New MailItem(MimeMessage.Load(Path))
    End Function

    ' 6 is olFolderInbox, the only folder asked for.
    Public Function GetDefaultFolder(ByVal FolderType As Integer) As Folder
        Dim Inbox As New Folder
        Dim sFolder As String = Environment.GetEnvironmentVariable("OUTLOOK_STUB_INBOX")
        If FolderType = 6 AndAlso Not String.IsNullOrEmpty(sFolder) AndAlso Directory.Exists(sFolder) Then
            For Each sFile As String In Directory.GetFiles(sFolder)
                Inbox.Items.Add(New MailItem(MimeMessage.Load(sFile)))
            Next
        End If
        Return Inbox
    End Function
End Class

Public Class Folder
    Public ReadOnly Property Items As New List(Of MailItem)
End Class

Public Class MailItem
    Private ReadOnly m_Message As MimeMessage

    Public Sub New(ByVal Message As MimeMessage)
        m_Message = Message
    End Sub

    Public ReadOnly Property Subject As String
        Get
            Return m_Message.Subject
        End Get
    End Property

    ' A message is read where its Status header holds R, as in mbox files.
    Public ReadOnly Property UnRead As Boolean
        Get
            Return Not If(m_Message.Headers("Status"), "").Contains("R")
        End Get
    End Property

    Public ReadOnly Property Attachments As List(Of Attachment)
        Get
            Return m_Message.Attachments.Select(Function(Entity) New Attachment(Entity)).ToList()
        End Get
    End Property

    ' Type 3 is olMSG, the message itself; 4 is olDoc, a text document of the message.
    Public Sub SaveAs(ByVal Path As String, ByVal Type As Integer)
        If Type = 3 Then
            m_Message.WriteTo(Path)
        ElseIf Type = 4 Then
            File.WriteAllText(Path, "From: " & m_Message.From.ToString() & vbCrLf &
                                    "To: " & m_Message.To.ToString() & vbCrLf &
                                    "Subject: " & m_Message.Subject & vbCrLf & vbCrLf &
                                    m_Message.TextBody)
        Else
            Throw New ArgumentException("Unsupported save type " & Type & ".")
        End If
    End Sub

    Public Sub Close(ByVal SaveMode As Integer)
    End Sub
End Class

Public Class Attachment
    Private ReadOnly m_Entity As MimeEntity

    Public Sub New(ByVal Entity As MimeEntity)
        m_Entity = Entity
    End Sub

    Public ReadOnly Property FileName As String
        Get
            If TypeOf m_Entity Is MimePart Then Return DirectCast(m_Entity, MimePart).FileName
            Return m_Entity.ContentType.Name
        End Get
    End Property

    Public Sub SaveAsFile(ByVal Path As String)
        Using Stream As FileStream = File.Create(Path)
            If TypeOf m_Entity Is MimePart Then
                DirectCast(m_Entity, MimePart).Content.DecodeTo(Stream)
            Else
                DirectCast(m_Entity, MessagePart).Message.WriteTo(Stream)
            End If
        End Using
    End Sub
End Class
