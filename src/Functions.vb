' Builds a mailto URI from the recipient, subject, body and optional cc and attachment values,
' then hands it to the shell so the system's default mail handler opens a draft message.
Option Compare Text

Imports System.Text
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Drawing.Imaging

Public Class Functions

    Public Sub CreateMailMessage(ByRef RecipientAddress As String, _
                                 Optional ByRef CCRecipientAddress As String = Nothing, _
                                 Optional ByRef Subject As String = Nothing, _
                                 Optional ByRef vBody As String = "", _
                                 Optional ByVal AttachFile As String = "")

        ' Any failure while building the URI or starting the process is ignored, and the caller
        ' gets no signal.
        On Error Resume Next

        Dim sb As New StringBuilder()

        sb.Append("mailto:" & RecipientAddress)
        ' Subject and body are percent-escaped, and appending "" turns Nothing into an empty
        ' string first; recipient, cc and attachment are appended exactly as given.
        sb.Append("?subject=" & Uri.EscapeDataString(Subject & ""))
        sb.Append("&body=" & Uri.EscapeDataString(vBody & ""))
        ' Under Option Compare Text, > "" holds for any non-empty string, so an empty or Nothing
        ' value leaves the parameter out.
        If CCRecipientAddress > "" Then
            sb.Append("&cc=" & CCRecipientAddress)
        End If

        If AttachFile > "" Then
            sb.Append("&attach=" & AttachFile)
        End If

        Dim RunProcess As New System.Diagnostics.Process()
        With RunProcess
            .StartInfo.FileName = sb.ToString()
            ' Shell execution lets the registered mailto handler take the URI instead of treating
            ' it as a program path.
            .StartInfo.UseShellExecute = True
            .StartInfo.RedirectStandardOutput = False
            .Start()
            .Dispose()
        End With

    End Sub


End Class
