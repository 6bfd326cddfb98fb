<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestFramework("CardReaderWriter.Tests.CodePagesTestFramework", "CardReaderWriter.Tests")>

''' <summary>xunit's framework, which first registers the code-page encodings, once, before any test runs.</summary>
Public Class CodePagesTestFramework
    Inherits Sdk.XunitTestFramework

    Public Sub New(messageSink As Abstractions.IMessageSink)
        MyBase.New(messageSink)
        ' Mono's code page 932 lacks the IBM extended kanji (髙, 﨑); the package's encoding holds them.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
    End Sub
End Class

''' <summary>
''' Answers each dialog the library shows, in the order given, and keeps what each said. Under Mono
''' a message box is a MessageBoxForm with its text in the private field msgbox_text; this timer,
''' started on the test's thread, ticks during the box's modal loop.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly answers As Queue(Of DialogResult)
    Private ReadOnly answered As New HashSet(Of Form)
    Private WithEvents clock As New Timer With {.Interval = 20}

    Public Sub New(ParamArray answers() As DialogResult)
        Me.answers = New Queue(Of DialogResult)(answers)
        clock.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles clock.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If box.GetType().Name = "MessageBoxForm" AndAlso box.Visible AndAlso answered.Add(box) Then
                Texts.Add(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                box.DialogResult = If(answers.Count > 0, answers.Dequeue(), DialogResult.Cancel)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        clock.Dispose()
    End Sub
End Class

''' <summary>
''' The card in the stand-in reader's slot: the file POSCRW_CARD, with the stripe's data on its first
''' line and the printed face after it, one item a line (x, y and text, tab-separated).
''' </summary>
Public Module Card
    Public ReadOnly Path As String = Environment.GetEnvironmentVariable("POSCRW_CARD")
    Public ReadOnly Esc As String = ChrW(27)

    Public Sub Insert(stripe As String, ParamArray face() As String)
        File.WriteAllText(Path, stripe & vbLf & String.Concat(face.Select(Function(line) line & vbLf)), New Text.UTF8Encoding(False))
    End Sub

    Public Function Lines() As String()
        Return File.ReadAllText(Path, Text.Encoding.UTF8).Split({vbLf}, StringSplitOptions.None)
    End Function

    Public Function Stripe() As String
        Return Lines()(0)
    End Function

    Public Function Face() As String()
        Return Lines().Skip(1).Where(Function(line) line <> "").ToArray()
    End Function

    ''' <summary>The printed texts alone, without their positions.</summary>
    Public Function Texts() As String()
        Return Face().Select(Function(line) line.Split({vbTab(0)}, 3)(2)).ToArray()
    End Function

    Public Function Item(x As Integer, y As Integer, text As String) As String
        Return x & vbTab & y & vbTab & text
    End Function

    ''' <summary>The port settings (DCB) that the reader keeps for a device, read through the driver.</summary>
    Public Function ReaderDcb(device As String) As CardRWManager.CRW_DCB
        Dim dcb As CardRWManager.CRW_DCB
        CardRWManager.CRWOpenDevice(device)
        Dim handle As Integer = CardRWManager.CRWGetDeviceHandle(0)
        CardRWManager.CRWGetCommDCBState(handle, dcb)
        CardRWManager.CRWCloseDevice(handle)
        Return dcb
    End Function

    ''' <summary>A sample patient in the given event args type, as the clinic's program fills it.</summary>
    Public Function Patient(Of T As New)() As T
        Dim e As Object = New T()
        e.StartDate = #1/1/2020#
        e.PatientID = 1234567
        e.MedicalNo = "12345"
        e.PatientName = "山田太郎"
        e.KanaName = "ﾔﾏﾀﾞ ﾀﾛｳ"
        e.AddingPoint = 1200
        e.UsedPoint = 0
        e.PointBalance = 34567
        e.ExpireDate = "2027/12/31"
        e.VisitedDate = #12/1/2026#
        e.NextVisitTitle = "次回来院日"
        e.NextVisitDate = #1/5/2027 10:30:00 AM#
        e.Message1 = "お大事に"
        e.Message2 = "受付 9:00-18:00"
        e.Message3 = "電話 03-0000-0000"
        e.Deposit = 50000
        Return e
    End Function
End Module
