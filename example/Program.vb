''' <summary>
''' 診療所のプログラムの代わりにカードリーダライタのジョブを一つ呼ぶ例。
''' 引数: &lt;point|nopoint|free&gt; &lt;connect|write|jal|nopoint|char&gt; [Name=value ...]
''' Name は Initialize の設定 (BAUDLATE, PARTY, DATABIT, STOPBIT, DEVICE, SERIAL_NO, USEDEVICE)、
''' cardPrintStartPosition、char の Text、またはイベント引数のプロパティ (PatientID, StartDate ...)。
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        ' The encoder is built without a byte order mark, so the console output does not begin
        ' with one.
        Console.OutputEncoding = New System.Text.UTF8Encoding(False)
        ' Mono のコードページ 932 には IBM 拡張漢字 (髙, 﨑) がないので、パッケージのエンコーディングを登録する。
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        ' Exit code 2 marks every usage error in this method, and 0 marks a job that ran to its
        ' end.
        If args.Length < 2 Then
            Console.WriteLine("使い方: Example <point|nopoint|free> <connect|write|jal|nopoint|char> [Name=value ...]")
            Return 2
        End If
        Dim manager As String = args(0), job As String = args(1)
        If manager <> "point" AndAlso manager <> "nopoint" AndAlso manager <> "free" Then Console.WriteLine("manager は point, nopoint, free のどれかです。") : Return 2
        ' These are the defaults for each setting and for cardPrintStartPosition and Text; a
        ' Name=value argument whose Name is a key here overrides the entry.
        Dim settings As New Dictionary(Of String, String) From {
            {"BAUDLATE", "9600"}, {"PARTY", "なし"}, {"DATABIT", "8"}, {"STOPBIT", "0"}, {"DEVICE", "COM1"},
            {"SERIAL_NO", "SN0001"}, {"USEDEVICE", "0"}, {"cardPrintStartPosition", "0"}, {"Text", "山田太郎"}}
        ' The value is declared Object so the property assignments below are late bound and work
        ' on either event args type.
        Dim e As Object
        If manager = "free" Then
            e = New WritePointCardFreeReservationEventArgs()
            ' Only the free reservation type has VIsitTime, so it is set inside this branch.
            e.VIsitTime = "10:30"
        Else
            e = New WritePointCardEventArgs()
        End If
        ' 見本の患者
        e.StartDate = Today
        e.PatientID = 1234567
        e.MedicalNo = "12345"
        e.PatientName = "山田太郎"
        e.KanaName = "ﾔﾏﾀﾞ ﾀﾛｳ"
        e.AddingPoint = 100
        e.UsedPoint = 50
        e.PointBalance = 1200
        ' ExpireDate is assigned formatted text, while the other dates here are assigned Date
        ' values.
        e.ExpireDate = Today.AddYears(1).ToString("yyyy/MM/dd")
        e.VisitedDate = Today
        e.NextVisitTitle = "次回来院日"
        e.NextVisitDate = Today.AddDays(14).AddHours(10).AddMinutes(30)
        e.Message1 = "ｵﾏﾁｼﾃｵﾘﾏｽ"
        e.Message2 = "お大事に"
        e.Message3 = "診療時間 9:00-18:00"
        For Each arg As String In args.Skip(2)
            ' Splitting into at most two parts keeps any later '=' inside the value.
            Dim pair() As String = arg.Split({"="c}, 2)
            If pair.Length < 2 Then Console.WriteLine("Name=value ではありません: " & arg) : Return 2
            If settings.ContainsKey(pair(0)) Then
                settings(pair(0)) = pair(1)
            Else
                ' A Name that is not a setting is assigned by name to a property of the event
                ' args, so the text reaches it through late binding.
                CallByName(e, pair(0), CallType.Let, pair(1))
            End If
        Next

        Dim logList As New Dictionary(Of String, String)
        ' The settings are passed in Initialize's parameter order, with only the baud rate
        ' converted to Integer; text that CInt cannot convert throws here, before any manager is
        ' initialized.
        Dim initializeArgs() As Object = {CInt(settings("BAUDLATE")), settings("PARTY"), settings("DATABIT"), settings("STOPBIT"), settings("DEVICE"), settings("SERIAL_NO"), settings("USEDEVICE")}
        Dim managerType As Type = If(manager = "free", GetType(CardRWFreeReservationManager), If(manager = "nopoint", GetType(CardRWManagerNoPoint), GetType(CardRWManager)))
        ' The target is Nothing, so Initialize is called as a Shared method on whichever manager
        ' type was chosen.
        managerType.GetMethod("Initialize").Invoke(Nothing, initializeArgs)

        ' The key joins manager and job, so a job the chosen manager lacks, such as "nopoint jal",
        ' falls through to Case Else.
        Select Case manager & " " & job
            Case "point connect" : CardRWManager.PointCard_connect(logList)
            Case "point write" : CardRWManager.WritePointCard(Nothing, e, CInt(settings("cardPrintStartPosition")), False, logList)
            Case "point jal" : CardRWManager.WritePointCard(Nothing, e, CInt(settings("cardPrintStartPosition")), True, logList)
            Case "point nopoint" : CardRWManager.WritePointCardNoPoint(Nothing, e, CInt(settings("cardPrintStartPosition")))
            ' The connect and write jobs of these two managers take no log list, so logList stays
            ' empty and the loop below prints nothing for them.
            Case "nopoint connect" : CardRWManagerNoPoint.PointCard_connect()
            Case "nopoint write" : CardRWManagerNoPoint.WritePointCard(Nothing, e)
            Case "free connect" : CardRWFreeReservationManager.PointCard_connect()
            Case "free write" : CardRWFreeReservationManager.WritePointCard(Nothing, e)
            Case "point char", "nopoint char", "free char"
                ' SearchedChar is found by reflection on the chosen manager type, so the char job
                ' runs the same way for all three managers.
                Console.WriteLine("SearchedChar(" & settings("Text") & ") = " & managerType.GetMethod("SearchedChar").Invoke(Nothing, {settings("Text")}).ToString())
            Case Else
                Console.WriteLine("この manager にその job はありません: " & manager & " " & job)
                Return 2
        End Select

        ' 制御文字 (ESC, カナ印字のシフトコード) は \x1B のように見える形で出す。
        For Each item As KeyValuePair(Of String, String) In logList
            ' Each control character becomes \x and its two hex digits; for example, ESC (code 27)
            ' prints as \x1B.
            Console.WriteLine(item.Key & ": " & System.Text.RegularExpressions.Regex.Replace(item.Value, "\p{Cc}", Function(m) "\x" & AscW(m.Value).ToString("X2")))
        Next
        Return 0
    End Function

End Module
