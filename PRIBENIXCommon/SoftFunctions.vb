Imports System.Text.RegularExpressions

''' <summary>
''' The program's messages and questions to the user. Message parts given as numbers are the
''' program's texts, by section and number.
''' </summary>
Public NotInheritable Class SoftFunctions

    ''' <summary>
    ''' The answer to the last SetInputDialog, read back by its callers.
    ''' </summary>
    Public NotInheritable Class InputDialogSet
        Public Shared Accepted As Boolean
        Public Shared UserAnswer As String = ""
    End Class

    ''' <summary>
    ''' The answer to the last MyMes. It stays until a caller sets it back to NULL, so a kept answer
    ''' can serve the next files without asking again.
    ''' </summary>
    Public NotInheritable Class MyMessSetup
        Public Shared Response As MessageResponsesEnum
    End Class

    ''' <summary>
    ''' MyMes' buttons, in the order they are shown; NULL is no answer yet.
    ''' </summary>
    Public Enum MessageResponsesEnum
        NULL
        IncrementNameR
        AsForPreviousR
        NoForPreviousR
        NoR
        Cancel
    End Enum

    Public Enum MyMsgIcons
        None
    End Enum

    Public Enum MyMessageButtonsType
        Standard
    End Enum

    ''' <summary>
    ''' The program's text number Index of section HpId. The program's language texts are not
    ''' at hand, so the text is a placeholder that names the section and the number.
    ''' </summary>
    Public Shared Function SI(ByVal HpId As Helper.Messkeys, ByVal Index As Integer) As String
        Return "[" & HpId.ToString() & " " & Index & "]"
    End Function

    ''' <summary>
    ''' A modal message of up to three parts, one a line. A number is text number n of section
    ''' HpId, a string is shown as given; Nothing and 0 add no line. Title 0 or Nothing shows the
    ''' program's name.
    ''' </summary>
    Public Shared Function Message(ByVal HpId As Helper.Messkeys, ByVal Text1 As Object, Optional ByVal Text2 As Object = Nothing, Optional ByVal Text3 As Object = Nothing, Optional ByVal Style As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As Object = Nothing) As MsgBoxResult
        Return MsgBox(Lines(HpId, Text1, Text2, Text3), Style, TitleText(Title))
    End Function

    ''' <summary>
    ''' Lets the message queue run while a job works.
    ''' </summary>
    Public Shared Sub EventDo()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Asks the user for a line of text in a modal window, at X, Y on the screen (0, 0 centres
    ''' it), hiding the typed characters when Masked. Sets InputDialogSet.Accepted when OK is
    ''' pressed and InputDialogSet.UserAnswer to the text ("" otherwise).
    ''' </summary>
    Public Shared Sub SetInputDialog(ByVal Title As Object, ByVal Prompt As String, ByVal DefaultAnswer As String, ByVal Masked As Boolean, ByVal X As Integer, ByVal Y As Integer)
        Dim Box As New TextBox With {.Text = DefaultAnswer, .Width = 400, .UseSystemPasswordChar = Masked}
        InputDialogSet.Accepted = (AskUser(Title, Prompt, Box, {"OK", "Cancel"}, 1, X, Y) = 0)
        InputDialogSet.UserAnswer = If(InputDialogSet.Accepted, Box.Text, "")
    End Sub

    ''' <summary>
    ''' Asks what to do with a file that is already there, in a modal window with one button for
    ''' each answer of MessageResponsesEnum; DefaultButton is the 1-based button Enter presses.
    ''' The answer goes to MyMessSetup.Response; closing the window answers Cancel. The message
    ''' parts are those of Message.
    ''' </summary>
    Public Shared Sub MyMes(ByVal HpId As Helper.Messkeys, ByVal Text1 As Object, ByVal Text2 As Object, ByVal Text3 As Object, ByVal DefaultButton As Integer, ByVal Icon As MyMsgIcons, ByVal Buttons As MyMessageButtonsType, ByVal Title As Object, ByVal TopMost As Boolean)
        Dim Names() As String = [Enum].GetNames(GetType(MessageResponsesEnum)).Skip(1).ToArray()
        ' Captions are the answers' names, e.g. "No For Previous" for NoForPreviousR.
        Dim Captions() As String = Names.Select(Function(N) Regex.Replace(N.TrimEnd("R"c), "\B([A-Z])", " $1")).ToArray()
        Dim Answer As Integer = AskUser(Title, Lines(HpId, Text1, Text2, Text3), Nothing, Captions, DefaultButton, 0, 0, TopMost)
        MyMessSetup.Response = CType(Answer + 1, MessageResponsesEnum)
    End Sub

    Private Shared Function Lines(ByVal HpId As Helper.Messkeys, ByVal ParamArray Parts() As Object) As String
        Dim Shown As New List(Of String)
        For Each Part As Object In Parts
            If TypeOf Part Is String Then
                If CStr(Part) <> "" Then Shown.Add(CStr(Part))
            ElseIf Part IsNot Nothing AndAlso IsNumeric(Part) Then
                If CInt(Part) <> 0 Then Shown.Add(SI(HpId, CInt(Part)))
            ElseIf Part IsNot Nothing Then
                Shown.Add(Part.ToString())
            End If
        Next
        Return String.Join(vbCrLf, Shown)
    End Function

    Private Shared Function TitleText(ByVal Title As Object) As String
        If Title Is Nothing OrElse (IsNumeric(Title) AndAlso CInt(Title) = 0) Then Return Application.ProductName
        Return Title.ToString()
    End Function

    ''' <summary>
    ''' Shows Prompt, the Input box if any and one button a caption in a modal window, and returns
    ''' the 0-based number of the button pressed; closing the window counts as the last button.
    ''' </summary>
    Private Shared Function AskUser(ByVal Title As Object, ByVal Prompt As String, ByVal Input As TextBox, ByVal Captions() As String, ByVal DefaultButton As Integer, ByVal X As Integer, ByVal Y As Integer, Optional ByVal TopMost As Boolean = False) As Integer
        Using Window As New Form With {.Text = TitleText(Title), .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .TopMost = TopMost, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .StartPosition = FormStartPosition.CenterScreen, .Tag = Captions.Length - 1}
            If X <> 0 Or Y <> 0 Then Window.StartPosition = FormStartPosition.Manual : Window.Location = New Point(X, Y)
            Dim Column As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(8)}
            Dim Row As New FlowLayoutPanel With {.AutoSize = True}
            Column.Controls.Add(New Label With {.Text = Prompt, .AutoSize = True, .MaximumSize = New Size(480, 0)})
            If Input IsNot Nothing Then Column.Controls.Add(Input)
            For i As Integer = 0 To Captions.Length - 1
                Dim Number As Integer = i
                Dim Pressed As New Button With {.Text = Captions(i), .AutoSize = True, .DialogResult = DialogResult.OK}
                AddHandler Pressed.Click, Sub() Window.Tag = Number
                Row.Controls.Add(Pressed)
            Next
            Column.Controls.Add(Row)
            Window.Controls.Add(Column)
            If DefaultButton >= 1 And DefaultButton <= Captions.Length Then Window.AcceptButton = CType(Row.Controls(DefaultButton - 1), Button)
            Window.CancelButton = CType(Row.Controls(Captions.Length - 1), Button)
            Window.ShowDialog()
            Return CInt(Window.Tag)
        End Using
    End Function

End Class
