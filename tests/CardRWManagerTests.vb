''' <summary>
''' Tests the point card manager on a connect by device name and on one by serial number, and on its
''' three write layouts. Each write is answered Yes through Dialogs and checked by reading the
''' stripe and the face back from the card file. The tests also check which keys the jobs put in the
''' log dictionary: EXITSUB holds "接続成功" after a connect, and a successful write adds the card
''' number and point total but no EXITSUB.
''' </summary>
Public Class CardRWManagerTests

    Private Const Confirm As String = "ポイントカードを印字します。よろしいですか？"

    <Fact>
    Public Sub PointCard_connect_OnDevicePathSetsThePort()
        Dim logList As New Dictionary(Of String, String)
        ' Even parity ("偶数") is read back from the reader as 2 in the DCB check below.
        CardRWManager.Initialize(19200, "偶数", "7", "2", "COM1", "SN0001", "0")
        Using dialogs As New Dialogs(DialogResult.OK)
            CardRWManager.PointCard_connect(logList)
            Assert.Equal({"ポイントカードの接続が確認できました。"}, dialogs.Texts)
        End Using
        Assert.Equal("接続成功", logList(CardRWManager.EXITSUB))
        Dim dcb As CardRWManager.CRW_DCB = ReaderDcb("COM1")
        Assert.Equal({19200, 2, 7, 2}, {dcb.BaudRate, dcb.Parity, dcb.BYTESIZE, dcb.StopBits})
    End Sub

    <Fact>
    Public Sub PointCard_connect_OnSerialNumberPath()
        Dim logList As New Dictionary(Of String, String)
        ' COM9 is a device the reader does not have, yet with USEDEVICE "1" the connect still
        ' succeeds because the reader is found by SERIAL_NO.
        CardRWManager.Initialize(9600, "なし", "8", "0", "COM9", "SN0001", "1")
        Using dialogs As New Dialogs(DialogResult.OK)
            CardRWManager.PointCard_connect(logList)
            Assert.Equal({"ポイントカードの接続が確認できました。"}, dialogs.Texts)
        End Using
        Assert.Equal("SN0001", logList("SERIAL_NO"))
        Assert.Equal("接続成功", logList(CardRWManager.EXITSUB))
    End Sub

    <Fact>
    Public Sub WritePointCard_WritesStripeAndFace()
        Dim logList As New Dictionary(Of String, String)
        CardRWManager.Initialize(9600, "なし", "8", "0", "COM1", "SN0001", "0")
        File.WriteAllText(Card.Path, "")
        Using dialogs As New Dialogs(DialogResult.Yes)
            ' A start position of 20 moves every item down by 20: the medical number goes to y 20
            ' and the name line to y 50, where they are at y 0 and y 30 with position 0.
            CardRWManager.WritePointCard(Nothing, Patient(Of WritePointCardEventArgs)(), 20, False, logList)
            Assert.Equal({Confirm}, dialogs.Texts)
        End Using
        Assert.Equal("1234567", Card.Stripe())
        ' Each value in the x 140 column is right-aligned in ten characters; for example, 1200
        ' points becomes "    1,200P", with four spaces.
        Assert.Equal({Item(0, 20, "カルテNo"), Item(140, 20, "     12345"),
                      Item(0, 50, Esc & "e20山田太郎" & Esc & "e00様"),
                      Item(0, 110, "今回発行P"), Item(140, 110, "    1,200P"),
                      Item(0, 140, "今回使用P"), Item(140, 140, "        0P"),
                      Item(0, 170, "現在P"), Item(140, 170, "   34,567P"),
                      Item(0, 200, "有効期限  2027/12/31"),
                      Item(0, 235, "来院日　  2026/12/01"),
                      Item(0, 270, "次回来院日"),
                      Item(40, 305, "2027/01/05"), Item(210, 305, "10:30"),
                      Item(10, 340, "お大事に"), Item(10, 370, "受付 9:00-18:00"), Item(10, 400, "電話 03-0000-0000")}, Card.Face())
        ' The card held no stripe before this write, and the logged card patient number is empty.
        Assert.Equal("", logList("CardPatientNo"))
        ' The logged total is the same padded text printed beside "現在P".
        Assert.Equal("   34,567P", logList("TotalPoint"))
        Assert.False(logList.ContainsKey(CardRWManager.EXITSUB))
    End Sub

    <Fact>
    Public Sub WritePointCard_JalterelPrintsMileLabelsInTheValueColumn()
        CardRWManager.Initialize(9600, "なし", "8", "0", "COM1", "SN0001", "0")
        File.WriteAllText(Card.Path, "")
        Using dialogs As New Dialogs(DialogResult.Yes)
            CardRWManager.WritePointCard(Nothing, Patient(Of WritePointCardEventArgs)(), 0, True, New Dictionary(Of String, String))
        End Using
        Assert.Equal("1234567", Card.Stripe())
        ' Skip(3) passes over the medical number and name items. With True as the fourth argument,
        ' the labels become "発行", "使用" and "残", and the values move to x 100 as ten-character
        ' "マイル" amounts; for example, 34567 becomes " 34,567マイル". The next visit title becomes
        ' "次回来院日時".
        Assert.Equal({Item(0, 90, "発行"), Item(100, 90, "  1,200マイル"),
                      Item(0, 120, "使用"), Item(100, 120, "      0マイル"),
                      Item(0, 150, "残"), Item(100, 150, " 34,567マイル"),
                      Item(0, 180, "有効期限  2027/12/31"),
                      Item(0, 215, "来院日　  2026/12/01"),
                      Item(0, 250, "次回来院日時")}, Card.Face().Skip(3).Take(9))
    End Sub

    <Fact>
    Public Sub WritePointCardNoPoint_WritesFaceWithoutPoints()
        CardRWManager.Initialize(9600, "なし", "8", "0", "COM1", "SN0001", "0")
        File.WriteAllText(Card.Path, "")
        Using dialogs As New Dialogs(DialogResult.Yes)
            CardRWManager.WritePointCardNoPoint(Nothing, Patient(Of WritePointCardEventArgs)())
            Assert.Equal({Confirm}, dialogs.Texts)
        End Using
        Assert.Equal("1234567", Card.Stripe())
        ' Unlike the manager without points, this layout puts a full-width space before "様" and
        ' starts the next visit block at y 155, not y 125.
        Assert.Equal({Item(0, 0, "カルテNo"), Item(140, 0, "     12345"),
                      Item(0, 30, Esc & "e20山田太郎" & Esc & "e00　様"),
                      Item(0, 90, "来院日　  2026/12/01"),
                      Item(0, 155, "次回来院日"),
                      Item(40, 190, "2027/01/05"), Item(210, 190, "10:30"),
                      Item(10, 255, "お大事に"), Item(10, 285, "受付 9:00-18:00"), Item(10, 315, "電話 03-0000-0000")}, Card.Face())
    End Sub
End Class
