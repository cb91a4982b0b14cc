' Text helpers that convert input to plain text, strip HTML tags, cut text at a null character,
' decode file URLs, find encodings by display name and measure text in the shared soft font.
' ConvertText returns its result through shared fields, so each call overwrites the last result.
' Option Compare Text makes the InStr and = comparisons here case-insensitive.
Option Compare Text
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports PRIBENIXCommon

Module Declarations
	Public Tempstring As String
End Module

Namespace DataManipulator
Public Class TextProcs
	Public Enum TextTypes
		RTF
		TXT
		HTML
		UNKNOWN
	End Enum
	''' <summary>
	''' All callers share this field, so read it right after ConvertText and before any other call.
	''' </summary>
	Public Shared ReturnData As Object
	Public Shared InputData As Object
	''' <summary>
	''' Result goes to ReturnData, which is reset first with InputData so any failure leaves it Nothing; only TXT
	''' output is produced.
	''' </summary>
	Public Shared Function ConvertText(IsFile As Boolean, InputFileOrText As String, RequiredOutput As TextTypes, Optional InputType As TextTypes = TextTypes.UNKNOWN) As Boolean
		On Error Resume Next
		ReturnData = Nothing
		InputData = Nothing
		' A .rtf or .txt extension overrides the InputType argument, while any other extension
		' keeps the caller's value.
		If IsFile Then
			InputData = My.Computer.FileSystem.ReadAllText(InputFileOrText, System.Text.Encoding.Default)
			Select Case LCase(System.IO.Path.GetExtension(InputFileOrText))
				Case ".rtf"
					InputType = TextTypes.RTF
				Case ".txt"
					InputType = TextTypes.TXT
			End Select
		Else
			' Text input depends entirely on InputType; if it stays UNKNOWN, nothing is converted
			' and the result is False.
			InputData = InputFileOrText
			InputFileOrText = Nothing
		End If
		Select Case RequiredOutput
			Case TextTypes.TXT
				Select Case InputType
					Case TextTypes.HTML
						ReturnData = RemoveHTMLTags(InputData)
					Case TextTypes.TXT
						ReturnData = InputData
					Case TextTypes.RTF
						Using Rtb As New RichTextBox
							Rtb.Rtf = InputData
							ReturnData = Rtb.Text
						End Using
				End Select
		End Select
		ConvertText = ReturnData IsNot Nothing
	End Function
	Public Shared Function RemoveHTMLTags(strText As String) As String
		On Error Resume Next
		strText = strText.Replace("<BR>", vbCrLf)
		strText = strText.Replace("<br>", vbCrLf)
		' Tags in these letter ranges become a space so the words around them stay apart; tags
		' such as <b>, <h1> or <p> fall outside the ranges and are removed by the second pass.
		Dim Expresion As String = "</[c-g\d]+>|</[i-o\d]+>|</[a\d]+>|</[q-z\d]+>|<[cg]+[^>]*>|<[i-o]+[^>]*>|<[q-z]+[^>]*>|<[a]+[^>]*>"
		Dim myRegex = New Regex(Expresion)
		Dim strOutput As String = myRegex.Replace(strText, " ")
		Dim myRegex1 = New Regex("<[^>]*>") ' This regex replaces all remaining HTML tags
		Return myRegex1.Replace(strOutput, "")
	End Function
	Public Shared Function TrimToNull(vText As String) As String
		' "abc" & vbNullChar & "xx" gives Pos 4 and returns "abc".
		Dim Pos As Integer = InStr(1, vText, vbNullChar)
		If Pos > 0 Then Return Left(vText, Pos - 1) Else Return vText
	End Function
	Public Function URLDecode(urltodec As String) As String
		On Error Resume Next
		urltodec = System.Uri.UnescapeDataString(urltodec)
		urltodec = urltodec.Replace("file://", "")
		Return urltodec
	End Function
	Public Shared Function FindEncoding(EncodingName As String) As System.Text.Encoding
		On Error Resume Next
		Dim ENowt As EncodingInfo, Encod As System.Text.Encoding
		Dim NormalEncod As System.Text.Encoding = System.Text.Encoding.UTF8
		For Each ENowt In System.Text.Encoding.GetEncodings
			Encod = ENowt.GetEncoding
			' Matches the display name, not the web name.
			If EncodingName = Encod.EncodingName Then
				Return Encod
			End If
		Next
		Return NormalEncod
	End Function
	Public Shared Function TextHeight(SomeText As String) As Single
		On Error Resume Next
		Dim lblTemp As New Windows.Forms.Label
		Dim frmTemp As Graphics
		lblTemp.Text = SomeText
		frmTemp = lblTemp.CreateGraphics
		Dim SizeOfString As SizeF = frmTemp.MeasureString(SomeText, PRIBENIXCommon.Options.SoftFont)
		frmTemp.Dispose()
		lblTemp.Dispose()
		lblTemp = Nothing
		Return SizeOfString.Height
	End Function
	Public Shared Function TextLenght(SomeText As String, CurrentMaxLenght As Integer) As Integer
		On Error Resume Next
		Dim lblTemp As New Windows.Forms.Label
		Dim frmTemp As Graphics
		lblTemp.Text = SomeText
		frmTemp = lblTemp.CreateGraphics
		Dim SizeOfString As SizeF = frmTemp.MeasureString(SomeText, PRIBENIXCommon.Options.SoftFont)
		' Keeps the larger of the measured width and CurrentMaxLenght, so calling this across many
		' strings gives the widest; a width of 120.6 against 100 gives 121.
		Dim Lenght As Integer = CInt(Math.Max(SizeOfString.Width, CSng(CurrentMaxLenght)))
		frmTemp.Dispose()
		lblTemp.Dispose()
		lblTemp = Nothing
		Return Lenght
	End Function
End Class
End Namespace
