' Opens Outlook through COM, walks a fixed folder path inside a store found by display name, and
' collects the distinct sender and To addresses of the mail items there that pass a pattern check.
' It sorts them and writes them to a text file in semicolon-separated groups of 50. Any failure is
' logged and swallowed, so the output file may be missing or only partly written.
Imports Microsoft.Office.Interop.Outlook
Imports System.IO
Imports System.Text.RegularExpressions

Namespace PhotoRT
Public Class EmailProcessor


    Private ReadOnly outlookFileName As String = "F:\Outlook Files\OutlookFilePer2013.pst"
    Private ReadOnly outputFilePath As String = "F:\Temp\Output.txt"

    Public Sub ProcessEmails()
        Try
            Dim outlookApp As Microsoft.Office.Interop.Outlook.Application = CType(CreateObject("Outlook.Application"), Microsoft.Office.Interop.Outlook.Application)
            Dim outlookNamespace As [NameSpace] = outlookApp.GetNamespace("MAPI")

            Dim outlookFolder As Folder = CType(outlookNamespace.Folders("OutlookFilePer2013"), Folder)

            Dim subFolder As Folder = CType(outlookFolder.Folders("Peranso 3"), Folder)
            Dim subsubfolder As Folder = CType(subFolder.Folders("Registration Keys"), Folder)

            Dim emailAddresses As New List(Of String)
            For Each item As Object In subsubfolder.Items
                If TypeOf item Is MailItem Then
                    Dim mail As MailItem = CType(item, MailItem)
                    Dim senderEmail As String = mail.SenderEmailAddress
                    ' To is tested as one whole string, so a value holding several recipients is
                    ' kept only if the entire string matches the pattern.
                    Dim recipientEmail As String = mail.To

                    ' List.Contains compares exactly, so the same address in different letter case
                    ' is kept twice.
                    If Not String.IsNullOrEmpty(senderEmail) AndAlso IsValidEmail(senderEmail) AndAlso Not emailAddresses.Contains(senderEmail) Then
                        emailAddresses.Add(senderEmail)
                    End If

                    If Not String.IsNullOrEmpty(recipientEmail) AndAlso IsValidEmail(recipientEmail) AndAlso Not emailAddresses.Contains(recipientEmail) Then
                        emailAddresses.Add(recipientEmail)
                    End If
                End If
            Next

            emailAddresses.Sort()

            Using writer As New StreamWriter(outputFilePath)
                Dim emailLines As New List(Of String)
                For Each email As String In emailAddresses
                    emailLines.Add(email)
                    ' Example: 120 addresses give lines of 50, 50 and 20, with a line holding a
                    ' single space after each full group.
                    If emailLines.Count = 50 Then
                        writer.WriteLine(String.Join(";", emailLines))
                        writer.WriteLine(" ")
                        emailLines.Clear()
                    End If
                Next

                If emailLines.Count > 0 Then
                    writer.WriteLine(String.Join(";", emailLines))
                End If
            End Using

        Catch ex As System.Exception
            Logger.Log(Logger.LogType.ErrorM, "EmailProcessor - ProcessEmails failed:", ex)
        End Try
    End Sub

    Public Function IsValidEmail(ByVal email As String) As Boolean
        Dim pattern As String = "^[a-zA-Z0-9_.+-]+@[a-zA-Z0-9-]+\.[a-zA-Z0-9-.]+$"
        Dim emailRegex As New Regex(pattern)
        Return emailRegex.IsMatch(email)
    End Function
End Class
End Namespace
