''' <summary>
''' Tests the manager without points: a connect whose port settings are read back from the reader,
''' and a write whose stripe and face are compared item by item. Odd parity ("奇数") is read back as
''' 1, and "1" stop bit as 1.
''' </summary>
Public Class CardRWManagerNoPointTests

    <Fact>
    Public Sub PointCard_connect_SetsThePort()
        CardRWManagerNoPoint.Initialize(4800, "奇数", "7", "1", "COM2", "SN0001", "0")
        Using dialogs As New Dialogs(DialogResult.OK)
            CardRWManagerNoPoint.PointCard_connect()
            Assert.Equal({"ポイントカードの接続が確認できました。"}, dialogs.Texts)
        End Using
        Dim dcb As CardRWManager.CRW_DCB = ReaderDcb("COM2")
        Assert.Equal({4800, 1, 7, 1}, {dcb.BaudRate, dcb.Parity, dcb.BYTESIZE, dcb.StopBits})
    End Sub

    <Fact>
    Public Sub WritePointCard_WritesStripeAndFace()
        CardRWManagerNoPoint.Initialize(9600, "なし", "8", "0", "COM1", "SN0001", "1")
        File.WriteAllText(Card.Path, "")
        Using dialogs As New Dialogs(DialogResult.Yes)
            CardRWManagerNoPoint.WritePointCard(Nothing, Patient(Of WritePointCardEventArgs)())
            Assert.Equal({"ポイントカードを印字します。よろしいですか？"}, dialogs.Texts)
        End Using
        Assert.Equal("1234567", Card.Stripe())
        ' No point lines are printed, so the visit date is at y 90 and the next visit title at y
        ' 125, with its date and time below it at x 40 and x 210.
        Assert.Equal({Item(0, 0, "カルテNo"), Item(140, 0, "     12345"),
                      Item(0, 30, Esc & "e20山田太郎" & Esc & "e00様"),
                      Item(0, 90, "来院日　  2026/12/01"),
                      Item(0, 125, "次回来院日"),
                      Item(40, 160, "2027/01/05"), Item(210, 160, "10:30"),
                      Item(10, 195, "お大事に"), Item(10, 225, "受付 9:00-18:00"), Item(10, 255, "電話 03-0000-0000")}, Card.Face())
    End Sub
End Class
