Imports GaltaRel.Cryptography

Public Class SharedStateTests
    Private Seen As New List(Of String)

    Private Sub OnConnection(ByVal HpId As PRIBENIXCommon.Helper.Messkeys, ByVal ID As PRIBENIXCommon.Helper.ConnectionTypes, ByVal SIData1 As Object, ByVal SIData2 As Object, ByVal SIData3 As Object, ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        Seen.Add(ID.ToString & ":" & PlainText)
        If PlainText = "salt" Then CryptographyHelper.SaltStr = "some salt"
    End Sub

    <Fact>
    Public Sub ExecutorsEventReachesHelperConnection()
        AddHandler Helper.Connection, AddressOf OnConnection
        Try
            Assert.True(Cryptography.Cryptography.TextEncrypting("plain text", "password123", True, CryptographyHelper.FileProcessingMethod.DataToText))
            Assert.Contains("Security:salt", Seen)
            Assert.NotEmpty(CryptographyHelper.ReturnString)
        Finally
            RemoveHandler Helper.Connection, AddressOf OnConnection
        End Try
    End Sub
End Class
