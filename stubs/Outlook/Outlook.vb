' Stands in for the Outlook program, which CreateObject("Outlook.Application") starts (there is no COM
' here: CreateObject makes the class whose ProgId fits). CreateItem(0) gives a new mail; Display hands
' the draft to the user for review, here by writing it as a text file (its To, CC and Subject lines, a
' blank line, then the body) into the folder that the setting OutlookDraftFolder names, by default the
' temp folder; the body is the HTML body where one is set. Nothing is sent.
Imports System.Configuration
Imports System.Runtime.InteropServices

Namespace Outlook

    <ProgId("Outlook.Application")>
    Public Class Application

        ''' <summary>A new item of the type given; 0 is a mail, the one type there is here.</summary>
        Public Function CreateItem(ByVal iItemType As Integer) As MailItem
            If iItemType <> 0 Then Throw New NotSupportedException("The Outlook stand-in makes mail items (type 0) only.")
            Return New MailItem
        End Function

    End Class

    ''' <summary>A mail draft.</summary>
    Public Class MailItem
        Public Property [To] As String = ""
        Public Property CC As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property HTMLBody As String = ""
        Public Property IsBodyHtml As Boolean

        ''' <summary>Shows the draft for review: writes it into the draft folder (modal or not, the same here).</summary>
        Public Sub Display(Optional ByVal bModal As Boolean = False)
            Dim sFolder As String = ConfigurationManager.AppSettings("OutlookDraftFolder")
            If String.IsNullOrEmpty(sFolder) Then sFolder = Path.GetTempPath()
            Directory.CreateDirectory(sFolder)
            Dim sBody As String = If(HTMLBody <> "", HTMLBody, Body)
            File.WriteAllText(Path.Combine(sFolder, "Outlook draft " & Guid.NewGuid().ToString("N") & ".txt"), "To: " & [To] & vbCrLf & "CC: " & CC & vbCrLf & "Subject: " & Subject & vbCrLf & vbCrLf & sBody)
        End Sub
    End Class

End Namespace
