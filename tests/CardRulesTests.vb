''' <summary>The rules and error paths the jobs rest on, each tried through every job that has it.</summary>
Public Class CardRulesTests

    ''' <summary>
    ''' This is the confirmation every write job shows first; the tests below drop it with Skip(1)
    ''' when they check later dialogs.
    ''' </summary>
    Private Const Confirm As String = "ポイントカードを印字します。よろしいですか？"
    ''' <summary>
    ''' The tests expect this control character before each half-width kana written to the card.
    ''' </summary>
    Private Shared ReadOnly Shift As String = ChrW(14)

    ''' <summary>The reader is named by DEVICE (useDevice "0") or, as the same name, by SERIAL_NO.</summary>
    Private Shared Sub Initialize(device As String, Optional dataBit As String = "8", Optional useDevice As String = "0")
        ' The same name is passed as DEVICE and as SERIAL_NO, so a reader is found whichever way
        ' USEDEVICE selects, and all three managers get identical port settings.
        CardRWManager.Initialize(9600, "なし", dataBit, "0", device, device, useDevice)
        CardRWManagerNoPoint.Initialize(9600, "なし", dataBit, "0", device, device, useDevice)
        CardRWFreeReservationManager.Initialize(9600, "なし", dataBit, "0", device, device, useDevice)
    End Sub

    ''' <summary>Whether the stand-in reader is still open.</summary>
    Private Shared Function ReaderLeftOpen() As Boolean
        ' A handle of 0 from index 0 is taken to mean no device is open.
        Return CardRWManager.CRWGetDeviceHandle(0) <> 0
    End Function

    Private Shared Function Sample(job As String) As Object
        ' The free job needs the args type that has VIsitTime; every other job takes
        ' WritePointCardEventArgs.
        If job = "free" Then Return Patient(Of WritePointCardFreeReservationEventArgs)()
        Return Patient(Of WritePointCardEventArgs)()
    End Function

    ''' <summary>Runs a write job with the dialogs answered as given and returns what they said.</summary>
    Private Shared Function Issue(job As String, e As Object, ParamArray answers() As DialogResult) As List(Of String)
        ' Answers are given in dialog order; once they run out, Dialogs answers Cancel.
        Using dialogs As New Dialogs(answers)
            Select Case job
                ' The point job runs with start position 0 and a throwaway log, so its face
                ' matches the other jobs' coordinates.
                Case "point" : CardRWManager.WritePointCard(Nothing, e, 0, False, New Dictionary(Of String, String))
                Case "pointNoPoint" : CardRWManager.WritePointCardNoPoint(Nothing, e)
                Case "nopoint" : CardRWManagerNoPoint.WritePointCard(Nothing, e)
                Case "free" : CardRWFreeReservationManager.WritePointCard(Nothing, e)
            End Select
            Return dialogs.Texts
        End Using
    End Function

    Private Shared Function Connect(manager As String) As List(Of String)
        Using dialogs As New Dialogs(DialogResult.OK)
            Select Case manager
                Case "point" : CardRWManager.PointCard_connect(New Dictionary(Of String, String))
                Case "nopoint" : CardRWManagerNoPoint.PointCard_connect()
                Case "free" : CardRWFreeReservationManager.PointCard_connect()
            End Select
            Return dialogs.Texts
        End Using
    End Function

    <Theory, InlineData("point"), InlineData("pointNoPoint"), InlineData("nopoint"), InlineData("free")>
    Public Sub StartDateAfterToday_IsRefusedAndTouchesNoCard(job As String)
        Initialize("COM1")
        Card.Insert("7654321", Item(0, 0, "前の印字"))
        Dim e As Object = Sample(job)
        e.StartDate = Today.AddDays(1)
        Assert.Equal({"ポイントカード開始日以前の発行はできません。"}, Issue(job, e, DialogResult.OK))
        Assert.Equal({"7654321", Item(0, 0, "前の印字"), ""}, Card.Lines())
    End Sub

    <Theory, InlineData("point"), InlineData("pointNoPoint"), InlineData("nopoint"), InlineData("free")>
    Public Sub AnotherPatientsCard_IsOverwrittenOnlyAfterYes(job As String)
        Initialize("COM1")
        Card.Insert("7654321", Item(0, 0, "前の印字"))
        ' The card's stripe 7654321 differs from the sample's 1234567, so after the confirmation
        ' (Yes) the job asks to overwrite; answering No leaves the card as it was.
        Dim texts As List(Of String) = Issue(job, Sample(job), DialogResult.Yes, DialogResult.No)
        Assert.Equal({"カードが違います。上書きしてもよろしいですか？"}, texts.Skip(1))
        Assert.Equal({"7654321", Item(0, 0, "前の印字"), ""}, Card.Lines())

        ' The same job answered Yes twice replaces both the stripe and the old face.
        Issue(job, Sample(job), DialogResult.Yes, DialogResult.Yes)
        Assert.Equal("1234567", Card.Stripe())
        Assert.DoesNotContain("前の印字", Card.Texts())
    End Sub

    <Theory, InlineData("point"), InlineData("pointNoPoint"), InlineData("nopoint"), InlineData("free")>
    Public Sub SamePatientsCard_WithATenDigitID_IsRewrittenWithoutAsking(job As String)
        Initialize("COM1")
        ' The stripe equals the ten-digit PatientID, so the only dialog is the confirmation and
        ' the card is rewritten without the overwrite question.
        Card.Insert("1234567890", Item(0, 0, "前の印字"))
        Dim e As Object = Sample(job)
        e.PatientID = 1234567890
        Assert.Single(Issue(job, e, DialogResult.Yes))
        Assert.Equal("1234567890", Card.Stripe())
        Assert.DoesNotContain("前の印字", Card.Texts())
    End Sub

    <Theory, InlineData("point"), InlineData("pointNoPoint"), InlineData("nopoint"), InlineData("free")>
    Public Sub EmptySlot_StopsAtTheRetryMessageAndClosesTheReader(job As String)
        Initialize("COM1")
        ' With no card file, the slot is empty. After the confirmation, the job shows the retry
        ' message and leaves no device open.
        File.Delete(Card.Path)
        Assert.Equal({"再度処理をしてください。"}, Issue(job, Sample(job), DialogResult.Yes, DialogResult.OK).Skip(1))
        Assert.False(ReaderLeftOpen())
    End Sub

    <Theory, InlineData("point"), InlineData("pointNoPoint"), InlineData("free")>
    Public Sub ErrorWhilePrinting_IsShownAndNothingIsWritten(job As String)
        Initialize("COM1")
        File.WriteAllText(Card.Path, "")
        Dim e As Object = Sample(job)
        e.KanaName = Nothing
        e.WriteKanaName = True
        Dim texts As List(Of String) = Issue(job, e, DialogResult.Yes, DialogResult.OK)
        Assert.Equal(2, texts.Count)
        Assert.StartsWith("91:", texts(1))
        Assert.Contains("[PrintCard", texts(1))
        Assert.Equal("", File.ReadAllText(Card.Path))
    End Sub

    <Theory, InlineData("point"), InlineData("pointNoPoint"), InlineData("nopoint"), InlineData("free")>
    Public Sub NameOverTenCharacters_IsCutAndMarkedAfterYes(job As String)
        Initialize("COM1")
        File.WriteAllText(Card.Path, "")
        Dim e As Object = Sample(job)
        ' The name has 13 characters. After a Yes to the length warning, its first ten are printed
        ' with "e10" in place of the usual "e20".
        e.PatientName = "寿限無寿限無五劫の擦り切れ"
        Dim texts As List(Of String) = Issue(job, e, DialogResult.Yes, DialogResult.Yes)
        Assert.Equal({"患者名が長いため、全て印字することができません。" & vbCrLf & "このまま印字してもよろしいですか？"}, texts.Skip(1))
        Assert.Contains(Card.Texts(), Function(text) text.StartsWith(Esc & "e10寿限無寿限無五劫の擦" & Esc & "e00"))
    End Sub

    <Theory, InlineData("point"), InlineData("pointNoPoint"), InlineData("nopoint"), InlineData("free")>
    Public Sub NameThatSearchedCharFlags_IsReplacedByTheWidenedKanaName(job As String)
        Initialize("COM1")
        File.WriteAllText(Card.Path, "")
        Dim e As Object = Sample(job)
        ' SearchedChar counts ①, so the name is not printed. The full-width form of KanaName is
        ' printed instead, with ﾀﾞ joined into ダ, and no item contains "山田".
        e.PatientName = "山田①郎"
        Assert.Single(Issue(job, e, DialogResult.Yes))
        Assert.Contains(Card.Texts(), Function(text) text.StartsWith(Esc & "e20ヤマダ タロウ" & Esc & "e00"))
        Assert.DoesNotContain(Card.Texts(), Function(text) text.Contains("山田"))
    End Sub

    <Theory, InlineData("point"), InlineData("pointNoPoint"), InlineData("nopoint"), InlineData("free")>
    Public Sub HalfWidthKanaInAMessage_GoesOutAsPrinterCodes(job As String)
        Initialize("COM1")
        File.WriteAllText(Card.Path, "")
        Dim e As Object = Sample(job)
        ' Each half-width kana, including small ｯ and ｰ, becomes the shift character followed by
        ' one printer character, while spaces and the digit pass through unchanged.
        e.Message1 = "ｶｯﾄ ｹｰｷ 1"
        Issue(job, e, DialogResult.Yes)
        Assert.Contains(Shift & "6" & Shift & "/" & Shift & "D " & Shift & "9" & Shift & "0" & Shift & "7 1", Card.Texts())
    End Sub

    <Theory, InlineData("point"), InlineData("pointNoPoint"), InlineData("nopoint"), InlineData("free")>
    Public Sub Message2And3_PrintByMedicalNo2DepositAndKanaName(job As String)
        Initialize("COM1")
        ' These three cases show which messages print. MedicalNo2 alone prints only Message1 and
        ' the medical number right-aligned in ten characters. WriteDeposit adds Message2 unless
        ' WriteKanaName is also set. Message3 prints in none of them, though the default sample
        ' prints both messages.
        For Each example In {New With {.MedicalNo2 = "A-77", .WriteDeposit = False, .WriteKanaName = False, .Message2 = False, .Message3 = False},
                             New With {.MedicalNo2 = "", .WriteDeposit = True, .WriteKanaName = False, .Message2 = True, .Message3 = False},
                             New With {.MedicalNo2 = "", .WriteDeposit = True, .WriteKanaName = True, .Message2 = False, .Message3 = False}}
            ' The card is blanked before each case so its texts come from that case's write alone.
            File.WriteAllText(Card.Path, "")
            Dim e As Object = Sample(job)
            e.MedicalNo2 = example.MedicalNo2
            e.WriteDeposit = example.WriteDeposit
            e.WriteKanaName = example.WriteKanaName
            Issue(job, e, DialogResult.Yes)
            Assert.Contains("お大事に", Card.Texts())
            Assert.Equal(example.MedicalNo2 <> "", Card.Texts().Contains("      A-77"))
            Assert.Equal(example.Message2, Card.Texts().Contains("受付 9:00-18:00"))
            Assert.Equal(example.Message3, Card.Texts().Contains("電話 03-0000-0000"))
        Next
    End Sub

    <Theory, InlineData("point"), InlineData("nopoint"), InlineData("free")>
    Public Sub ReaderNotPresent_FailsConnectAndWrite(manager As String)
        ' COM9 is not present, so the connect fails with its single message.
        Initialize("COM9")
        Assert.Equal({"ポイントカードの接続が確認できません。"}, Connect(manager))
        File.WriteAllText(Card.Path, "")
        ' Both lookup paths are tried with the absent name SN0009. Each fails after the
        ' confirmation, and the card stays empty.
        For Each useDevice As String In {"0", "1"}
            Initialize("SN0009", useDevice:=useDevice)
            Assert.Equal({"ポイントカードの接続が確認できません。"}, Issue(manager, Sample(manager), DialogResult.Yes, DialogResult.OK).Skip(1))
        Next
        Assert.Equal("", File.ReadAllText(Card.Path))
    End Sub

    <Theory, InlineData("point"), InlineData("nopoint"), InlineData("free")>
    Public Sub DataBitThatIsNotANumber_GivesThePortSettingErrorAndClosesTheReader(manager As String)
        ' A data bit of "八" is not a number. Both the connect and the write then end with one
        ' message that starts "13:" and ends "[ポート設定]".
        Initialize("COM1", "八")
        File.WriteAllText(Card.Path, "")
        ' The write's dialog list is cut after the confirmation and copied to a list so both runs
        ' return the same type.
        For Each run As Func(Of List(Of String)) In {Function() Connect(manager), Function() Issue(manager, Sample(manager), DialogResult.Yes, DialogResult.OK).Skip(1).ToList()}
            Dim texts As List(Of String) = run()
            Assert.Single(texts)
            Assert.StartsWith("13:", texts(0))
            Assert.EndsWith("[ポート設定]", texts(0))
        Next
        ' After the port setting error, no device is left open and nothing is written to the card.
        Assert.False(ReaderLeftOpen())
        Assert.Equal("", File.ReadAllText(Card.Path))
    End Sub
End Class
