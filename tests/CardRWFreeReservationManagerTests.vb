Public Class CardRWFreeReservationManagerTests

    <Fact>
    Public Sub PointCard_connect_SetsThePort()
        CardRWFreeReservationManager.Initialize(38400, "偶数", "7", "2", "COM3", "SN0001", "0")
        Using dialogs As New Dialogs(DialogResult.OK)
            CardRWFreeReservationManager.PointCard_connect()
            Assert.Equal({"ポイントカードの接続が確認できました。"}, dialogs.Texts)
        End Using
        Dim dcb As CardRWManager.CRW_DCB = ReaderDcb("COM3")
        Assert.Equal({38400, 2, 7, 2}, {dcb.BaudRate, dcb.Parity, dcb.BYTESIZE, dcb.StopBits})
    End Sub

    <Fact>
    Public Sub WritePointCard_WritesStripeAndFaceWithVisitTime()
        CardRWFreeReservationManager.Initialize(9600, "なし", "8", "0", "COM1", "SN0001", "0")
        File.WriteAllText(Card.Path, "")
        Dim e As WritePointCardFreeReservationEventArgs = Patient(Of WritePointCardFreeReservationEventArgs)()
        ' The visit time is printed as free text at x 40, y 285, where the other managers print
        ' the next visit's date and time as two items.
        e.VIsitTime = "午前10時"
        Using dialogs As New Dialogs(DialogResult.Yes)
            CardRWFreeReservationManager.WritePointCard(Nothing, e)
            Assert.Equal({"Free予約カードを印字します。よろしいですか？"}, dialogs.Texts)
        End Using
        Assert.Equal("1234567", Card.Stripe())
        ' The title and next visit date share one line at y 250, so the later items move up: the
        ' messages are at y 320 to 380 rather than 340 to 400.
        Assert.Equal({Item(0, 0, "カルテNo"), Item(140, 0, "     12345"),
                      Item(0, 30, Esc & "e20山田太郎" & Esc & "e00様"),
                      Item(0, 90, "今回発行P"), Item(140, 90, "    1,200P"),
                      Item(0, 120, "今回使用P"), Item(140, 120, "        0P"),
                      Item(0, 150, "現在P"), Item(140, 150, "   34,567P"),
                      Item(0, 180, "有効期限  2027/12/31"),
                      Item(0, 215, "来院日　  2026/12/01"),
                      Item(0, 250, "次回来院日  2027/01/05"),
                      Item(40, 285, "午前10時"),
                      Item(10, 320, "お大事に"), Item(10, 350, "受付 9:00-18:00"), Item(10, 380, "電話 03-0000-0000")}, Card.Face())
    End Sub
End Class
