' Drives a card reader/writer through the native PosCrw.dll. It tests the connection, writes a
' patient ID to a card's magnetic stripe, and prints chart numbers, name, point figures, visit
' dates and messages on the card surface. Initialize stores the serial and device settings in
' shared fields. The three public routines read them to open the device into the shared handle
' lhDev, apply port settings when USEDEVICE is "0", run CRWInitial guarded by blnini, and close
' the device at the end, which resets lhDev to 0 and blnini to False. The write routines wait for
' a card, hand over to PrintCard or PrintCardNoPoint, then eject the card; every device command
' starts asynchronously and is polled with CRWResultFunction while Application.DoEvents keeps the
' UI running.
Imports System.Text

Public Class CardRWManager


    ''' <summary>
    ''' Passed ByRef to CRWGetCommDCBState and CRWSetCommDCBState, so its field order and sizes are
    ''' the layout native code reads and writes; the fields follow the Win32 serial DCB one for one,
    ''' and changing a type or the order would shift every later field. ポート設定 changes only BaudRate,
    ''' Parity, BYTESIZE and StopBits and hands every other field back exactly as the device
    ''' reported it.
    ''' </summary>
    Public Structure CRW_DCB
        Dim DCBlength As Integer
        Dim BaudRate As Integer
        Dim fBitFields As Integer
        Dim wReserved As Short
        Dim XonLim As Short
        Dim XoffLim As Short
        Dim BYTESIZE As Byte
        Dim Parity As Byte
        Dim StopBits As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim wReserved1 As Short
    End Structure
#Region "プロパティ"
    ''' <summary>
    ''' The serial settings and device names are read-only from outside; Initialize is their only
    ''' writer. It must therefore run before PointCard_connect or either write routine, otherwise
    ''' they compare and open Nothing.
    ''' </summary>
    Public Shared ReadOnly Property BAUDLATE() As Integer
        Get
            Return m_BAUDLATE
        End Get
    End Property
    Private Shared m_BAUDLATE As Integer
    ''' <summary>
    ''' PARTY is matched against three Japanese labels in ポート設定. DATABIT and STOPBIT are strings
    ''' that ポート設定 converts to Byte, so they must hold whole numbers from 0 to 255.
    ''' </summary>
    Public Shared ReadOnly Property PARTY() As String
        Get
            Return m_PARTY
        End Get
    End Property
    Private Shared m_PARTY As String
    Public Shared ReadOnly Property DATABIT() As String
        Get
            Return m_DATABIT
        End Get
    End Property
    Private Shared m_DATABIT As String
    Public Shared ReadOnly Property STOPBIT() As String
        Get
            Return m_STOPBIT
        End Get
    End Property
    Private Shared m_STOPBIT As String
    ''' <summary>
    ''' DEVICE is the name opened when USEDEVICE is "0". SERIAL_NO is opened for any other USEDEVICE
    ''' value, and in that case the port settings are never applied.
    ''' </summary>
    Public Shared ReadOnly Property DEVICE() As String
        Get
            Return m_DEVICE
        End Get
    End Property
    Private Shared m_DEVICE As String
    Public Shared ReadOnly Property SERIAL_NO() As String
        Get
            Return m_SERIAL_NO
        End Get
    End Property
    Private Shared m_SERIAL_NO As String
    ''' <summary>
    ''' Device handle shared by every routine and passed as the first argument of each native call.
    ''' Each public routine sets it after opening and returns it to 0 when it closes. Because the
    ''' wait loops call Application.DoEvents, a second click that enters another routine of this
    ''' class would work on the same handle.
    ''' </summary>
    Public Shared lhDev As Integer
    ''' <summary>
    ''' True once CRWInitial has finished on the open device. Every close path resets it to False,
    ''' so each routine that opens the device runs the initialization again.
    ''' </summary>
    Public Shared blnini As Boolean
    ''' <summary>
    ''' Key under which each routine records how it ended in the caller's log dictionary.
    ''' Dictionary.Add throws on a duplicate key, so one dictionary can take only one exit reason,
    ''' and only one value for each other key.
    ''' </summary>
    Public Const EXITSUB As String = "ExitSub"
    Public Shared ReadOnly Property USEDEVICE() As String
        Get
            Return m_USEDEVICE
        End Get
    End Property
    Private Shared m_USEDEVICE As String
    Public NoPoint As Boolean
#End Region
#Region "Initialize"
    ''' <summary>
    ''' Only stores the values. Nothing is validated, opened or converted here; bad values surface
    ''' later in ポート設定 or when the device is opened.
    ''' </summary>
    Public Shared Sub Initialize(ByVal _BAUDLATE As Integer, ByVal _PARTY As String, ByVal _DATABIT As String, ByVal _STOPBIT As String, ByVal _DEVICE As String, ByVal _SERIAL_NO As String, ByVal _USEDEVICE As String)
        m_BAUDLATE = _BAUDLATE
        m_PARTY = _PARTY
        m_DATABIT = _DATABIT
        m_STOPBIT = _STOPBIT
        m_DEVICE = _DEVICE
        m_SERIAL_NO = _SERIAL_NO
        m_USEDEVICE = _USEDEVICE
    End Sub
#End Region
    ''' <summary>
    ''' Connection test. Opens the device, applies port settings, runs the initialization and then
    ''' closes the device again even on success; the outcome goes to a message box and under EXITSUB
    ''' in logList. There is no error handler, so a duplicate key in logList or a native failure
    ''' propagates to the caller.
    ''' </summary>
    Public Shared Sub PointCard_connect(ByVal logList As Dictionary(Of String, String))
        Dim result As Short

        Dim lpszDevice As String

        ' Counts initialization polls so the wait below can give up.
        Dim count As Long = 0
        Dim iRet As Integer, hFunc1 As Integer, iWinErr As Integer

        logList.Add("USEDEVICE", USEDEVICE)
        If USEDEVICE = "0" Then
            lpszDevice = DEVICE
            logList.Add("DEVICE", lpszDevice)
            ' The open checks treat a return of -1 from CRWOpenDevice as failure and any other
            ' value as success. CRWGetDeviceHandle is then called with the current lhDev; a
            ' non-zero answer replaces lhDev and a zero answer leaves it as it was.
            If CRWOpenDevice(lpszDevice) <> -1 Then
                If CRWGetDeviceHandle(lhDev) = 0 Then
                    'No Process
                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If
            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                logList.Add(EXITSUB, "接続失敗")
                Exit Sub
            End If
        Else
            ' Any USEDEVICE other than "0" opens the device by SERIAL_NO instead of DEVICE.
            lpszDevice = SERIAL_NO
            logList.Add("SERIAL_NO", lpszDevice)
            If CRWOpenDevice(lpszDevice) <> -1 Then
                If CRWGetDeviceHandle(lhDev) = 0 Then
                    'No Process
                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If
            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                logList.Add(EXITSUB, "接続失敗")
                Exit Sub
            End If
        End If

        ' Port settings are written only in the USEDEVICE "0" case. On failure the device is
        ' closed at once and lhDev cleared, while blnini is left untouched.
        If USEDEVICE = "0" Then
            If Not ポート設定() Then
                CRWCloseDevice(lhDev) : lhDev = 0
                logList.Add(EXITSUB, "ポート設定")
                Exit Sub
            End If
        End If

        ' CRWInitial only starts the command: its function handle comes back in hFunc1, and the
        ' result is polled until CRWResultFunction returns 0. The count check runs before each
        ' poll, so at most 101 polls happen (count 0 to 100) before the loop gives up with iRet
        ' still non-zero.
        If Not blnini Then
            iRet = 0
            result = CRWInitial(lhDev, iWinErr, hFunc1, iRet)
            If result = 0 Then
                Do
                    If count > 100 Then Exit Do
                    iRet = CRWResultFunction(lhDev, hFunc1, iWinErr)
                    ' DoEvents between polls keeps the window responsive, but it also lets other
                    ' UI handlers run while the device is mid-command.
                    Application.DoEvents()
                    count += 1
                Loop While iRet <> 0
                ' Failure means a Windows error left in iWinErr or a last poll result of 997. A
                ' loop that gave up with any other non-zero code still counts as success here.
                If iWinErr <> 0 Or iRet = 997 Then
                    MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                    ' Close pattern used throughout the class. When CRWGetDeviceHandle does not
                    ' return a positive handle, the stored lhDev is closed as it is; otherwise the
                    ' returned handle replaces lhDev and is closed. Either way lhDev ends at 0.
                    If CRWGetDeviceHandle(lhDev) <= 0 Then
                        CRWCloseDevice(lhDev)
                        lhDev = 0
                    Else
                        lhDev = CRWGetDeviceHandle(lhDev)
                        CRWCloseDevice(lhDev)
                        lhDev = 0
                    End If
                    blnini = False
                    logList.Add(EXITSUB, "lFRet = 997")
                    Exit Sub
                End If
            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                If CRWGetDeviceHandle(lhDev) <= 0 Then
                    CRWCloseDevice(lhDev)
                    lhDev = 0
                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                    CRWCloseDevice(lhDev)
                    lhDev = 0
                End If
                blnini = False
                logList.Add(EXITSUB, "CRWInitial<>0")
                Exit Sub
            End If
            blnini = True
        End If

        ' On success the device is still closed and blnini cleared, so this routine leaves nothing
        ' open; the write routines open and initialize the device on their own.
        If CRWGetDeviceHandle(lhDev) <= 0 Then
            CRWCloseDevice(lhDev)
            lhDev = 0
        Else
            lhDev = CRWGetDeviceHandle(lhDev)
            CRWCloseDevice(lhDev)
            lhDev = 0
        End If
        blnini = False
        MsgBox("ポイントカードの接続が確認できました。", MsgBoxStyle.Information, "情報")
        logList.Add(EXITSUB, "接続成功")
    End Sub
    ''' <summary>
    ''' Reads the current serial settings of lhDev, overwrites baud rate, parity, data bits and stop
    ''' bits from the stored settings, and writes them back. Returns True only when both native
    ''' calls return non-zero and no runtime error occurs. The caller must already have opened
    ''' lhDev.
    ''' </summary>
    Private Shared Function ポート設定() As Boolean
        ポート設定 = False
        Dim BytParity As Byte
        Dim BytData As Byte
        Dim BytStopBits As Byte
        Dim CRW_COM As CRW_DCB

        ' A conversion error below, for example a DATABIT that is not a number, jumps to
        ' Check_Error, shows the error and returns False.
        On Error GoTo Check_Error

        ' Both DCB calls report failure with 0. This early exit returns the False set at the top.
        If CRWGetCommDCBState(lhDev, CRW_COM) = 0 Then
            MsgBox("ポイントカードのデバイスが不正か、設定を取得できません。", vbCritical, "ｴﾗｰ")
            Exit Function
        End If

        ' なし, 偶数 and 奇数 give 0, 2 and 1. Any other label leaves BytParity at its default 0, the
        ' same result as なし.
        Select Case PARTY
            Case "なし"
                BytParity = 0
            Case "偶数"
                BytParity = 2
            Case "奇数"
                BytParity = 1
        End Select

        ' Implicit String to Byte conversions: "8" becomes 8, while a value over 255 or a
        ' non-number raises a runtime error that is handled at Check_Error.
        BytData = DATABIT
        BytStopBits = STOPBIT


        CRW_COM.BaudRate = BAUDLATE           'ボーレート
        CRW_COM.Parity = BytParity            'パリティ
        CRW_COM.BYTESIZE = BytData            'データビット
        CRW_COM.StopBits = BytStopBits        'ストップビット

        If CRWSetCommDCBState(lhDev, CRW_COM) = 0 Then
            MsgBox("ポイントカードのデバイスが不正か、設定を取得できません。", vbCritical, "ｴﾗｰ")
            Exit Function
        End If
        ' Returning before the label keeps the success path from showing the error box.
        Return True
Check_Error:
        ' Reached only through a runtime error; shows the error number, the description and the
        ' routine name, then returns False.
        MsgBox(Err.Number & ":" & Err.Description & vbCrLf & "[ポート設定]", vbCritical, "ｴﾗｰ")
        Return False
    End Function
    ''' <summary>
    ''' Waits, pumping messages, until the device ends the card wait. Returns False when
    ''' CRWWaitForCard does not return 0, the device reports 6 (redo) or an error is raised.
    ''' </summary>
    Private Shared Function コマンド_カード待ち() As Boolean

        Dim iRet As Integer
        Dim hFunc As Integer
        Dim iWinErr As Integer
        コマンド_カード待ち = False

        On Error GoTo Check_Error
        'コマンド　カード待ち
        If CRWWaitForCard(lhDev, iWinErr, hFunc) = 0 Then
            ' The poll has no count limit. It ends only when the device returns 0, or 6 for the
            ' redo case. The double DoEvents keeps the form responsive meanwhile.
            Do
                iRet = CRWResultFunction(lhDev, hFunc, iWinErr)
                Application.DoEvents()
                Application.DoEvents()
                If iRet = 6 Then
                    コマンド_カード待ち = False
                    MsgBox("再度処理をしてください。", vbCritical, "ｴﾗｰ")
                    ' Jumps to the shared exit label, skipping the assignment of True, so the
                    ' function returns False.
                    GoTo Check_Error
                End If
            Loop While iRet <> 0
            コマンド_カード待ち = True
        End If
' Reached on success, on failure and on error alike. On Error GoTo 0 makes an error in the cleanup
' go to the caller instead of back to this label. The card-wait function is closed only when both
' hFunc and lhDev are non-zero.
Check_Error:
        On Error GoTo 0
        If hFunc <> 0 And lhDev <> 0 Then CRWCloseFunction(lhDev, hFunc)
    End Function
    ''' <summary>
    ''' Issue flow for a points card: date and confirmation checks, open, port settings,
    ''' initialization, card wait, PrintCard, eject, close. The date check and the confirmation
    ''' return before anything is logged or opened. Every exit after the device is opened goes
    ''' through Device_Close or Check_Error, and both leave lhDev at 0 and blnini False.
    ''' </summary>
    Public Shared Sub WritePointCard(ByVal sender As Object, ByVal e As WritePointCardEventArgs, ByVal cardPrintStartPosition As Integer, ByVal isJalterel As Boolean, ByVal logList As Dictionary(Of String, String))
        Dim iRet As Integer
        Dim hFunc As Integer
        Dim hFunc1 As Integer
        Dim iWinErr As Integer, result As Short
        Dim lpszDevice As String
        Dim count As Long = 0
        On Error GoTo Check_Error
        ' Compares dates only, so issuing on StartDate itself is allowed. For example, StartDate
        ' on the 10th with today the 9th is refused, while today the 10th passes.
        If Now.Date < e.StartDate.Date Then
            MessageBox.Show("ポイントカード開始日以前の発行はできません。")
            Exit Sub
        End If

        If MessageBox.Show("ポイントカードを印字します。よろしいですか？", "カード印字", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then Exit Sub

        ' Opening follows the same two branches as the connection check, logging which name was
        ' used.
        logList.Add("USEDEVICE", USEDEVICE)
        If USEDEVICE = "0" Then
            lpszDevice = DEVICE
            logList.Add("DEVICE", lpszDevice)
            If CRWOpenDevice(lpszDevice) <> -1 Then
                If CRWGetDeviceHandle(lhDev) = 0 Then

                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If

            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                logList.Add(EXITSUB, "接続失敗")
                Exit Sub
            End If
        Else
            lpszDevice = SERIAL_NO
            logList.Add("SERIAL_NO", lpszDevice)
            If CRWOpenDevice(lpszDevice) <> -1 Then
                If CRWGetDeviceHandle(lhDev) = 0 Then

                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If
            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                logList.Add(EXITSUB, "接続失敗")
                Exit Sub
            End If
        End If

        ' A port-setting failure still goes through Device_Close, which closes the device and also
        ' resets blnini.
        If USEDEVICE = "0" Then
            If Not ポート設定() Then
                logList.Add(EXITSUB, "ポート設定()")
                GoTo Device_Close
            End If
        End If

        'イニシャライズ処理
        If Not blnini Then
            ' As in the connection check, the poll stops after 101 results. A refused CRWInitial, a
            ' Windows error or a final 997 closes the device.
            result = CRWInitial(lhDev, iWinErr, hFunc1, 0)
            If result = 0 Then
                Do
                    If count > 100 Then Exit Do
                    iRet = CRWResultFunction(lhDev, hFunc1, iWinErr)
                    Application.DoEvents()
                    count += 1
                Loop While iRet <> 0
            End If
            ' Or evaluates all three tests. When CRWInitial refused, the loop never ran and iRet
            ' keeps its default 0, so only result decides.
            If result <> 0 Or iWinErr <> 0 Or iRet = 997 Then
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                logList.Add(EXITSUB, "CRWInitial")
                GoTo Device_Close
            End If
            blnini = True
        End If

        ' Runs only after a successful initialization. A False return closes the device without
        ' printing; that covers no card, redo code 6 and a raised error.
        If Not コマンド_カード待ち() Then
            logList.Add(EXITSUB, "コマンド_カード待ち()")
            GoTo Device_Close
        End If


        ' PrintCard reports failure only through message boxes and logList. The card is therefore
        ' ejected below whether printing finished or not.
        PrintCard(sender, e, cardPrintStartPosition, isJalterel, logList)
        'カード取り出し
        result = CRWCardOut(lhDev, iWinErr, hFunc, 1)
        If result = 0 Then
            Do
                iRet = CRWResultFunction(lhDev, hFunc, iWinErr)
                Application.DoEvents()
            Loop While iRet <> 0
        End If

' Shared close path for success and for handled failures. The Exit Sub after it keeps normal
' completion out of Check_Error.
Device_Close:
        If CRWGetDeviceHandle(lhDev) <= 0 Then
            CRWCloseDevice(lhDev)
            lhDev = 0
        Else
            lhDev = CRWGetDeviceHandle(lhDev)
            CRWCloseDevice(lhDev)
            lhDev = 0
        End If
        blnini = False

        Exit Sub
' Entered only through a runtime error. Closes lhDev directly when non-zero, without the
' CRWGetDeviceHandle lookup that Device_Close uses, and clears blnini.
Check_Error:
        MsgBox(Err.Number & ":" & Err.Description & vbCrLf & "[cmdPoint_Click]", vbCritical, "ｴﾗｰ")
        If lhDev <> 0 Then CRWCloseDevice(lhDev) : lhDev = 0
        blnini = False
        Exit Sub


    End Sub
    ''' <summary>
    ''' Runs on a device that already holds a card. It reads the stripe, asks before overwriting a
    ''' card issued to another patient, writes and verifies PatientID on the stripe, erases the old
    ''' print, buffers each text line at its position, then prints. Lines are placed top down from
    ''' cardPrintStartPosition and rowPosition only grows. Every exit goes through Check_Error.
    ''' </summary>
    Private Shared Sub PrintCard(ByVal sender As Object, ByVal e As WritePointCardEventArgs, ByVal cardPrintStartPosition As Integer, ByVal isJalterel As Boolean, ByVal logList As Dictionary(Of String, String))

        Dim hFunc As Integer, lpbData As Integer
        Dim DataSize As Integer
        Dim iWinErr As Integer
        Dim strMedicalNo As String = ""
        ' Receives the raw stripe data. With 4096 as the upper bound, the buffer holds 4097 bytes.
        Dim byteWork(4096) As Byte
        Dim wkWideName As String
        Dim Str As String
        Dim pin As System.Runtime.InteropServices.GCHandle
        Dim enc As System.Text.Encoding

        ' Filled by CRWMSResultVerify. Only sISO1 is checked afterwards.
        Dim sISO1 As Integer = 0
        Dim sISO2 As Integer = 0
        Dim sISO3 As Integer = 0
        Dim sJIS2 As Integer = 0
        Dim j As Short
        Dim strTxt As String
        Dim strMessage(3) As String
        Dim wkName As String = ""
        Dim bLong As Boolean
        Dim valuePosX As Integer
        Dim Temp As String

        On Error GoTo Check_Error
        'リードMS
        If Not Print_CRWResultFunction(CRWReadMSData(lhDev, iWinErr, hFunc, 10, 0), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "Print_CRWResultFunction") : GoTo Check_Error
        'GetMSData
        Dim asciiEnc As New System.Text.ASCIIEncoding()
        ' Pinned so the garbage collector cannot move byteWork while native code writes through
        ' its address. The handle is freed in Check_Error.
        pin = System.Runtime.InteropServices.GCHandle.Alloc(byteWork, System.Runtime.InteropServices.GCHandleType.Pinned)
        lpbData = pin.AddrOfPinnedObject().ToInt32()

        If Not Print_CRWResultFunction(CRWGetMSData(lhDev, iWinErr, hFunc, 10, DataSize, lpbData), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        ' DataSize, written by CRWGetMSData, is clamped to 0 through 4097 so GetString never reads
        ' past the buffer. For example, a reported size of 6 turns the first 6 bytes into the card
        ' number compared below.
        Dim strCardPatientNo As String = asciiEnc.GetString(byteWork, 0, Math.Max(0, Math.Min(DataSize, byteWork.Length)))
#Region "カード番号の確認"
        logList.Add("CardPatientNo", strCardPatientNo)
        logList.Add("PatientID", e.PatientID.ToString)
        ' An empty read and a matching number both go straight to notPrinted. A different number,
        ' such as card 123 for patient 456, asks before overwriting; answering No aborts through
        ' Check_Error before anything is written.
        If strCardPatientNo <> "" Then
            If strCardPatientNo <> e.PatientID.ToString Then
                GoTo printed
            End If
        End If
        GoTo notPrinted
printed:
        If MessageBox.Show("カードが違います。上書きしてもよろしいですか？", "確認", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
            logList.Add(EXITSUB, "カードが違います。")
            GoTo Check_Error
        End If
notPrinted:
#End Region
        wkName = String.Empty

        ' The kana line is widened, full-width spaces become half-width, and it is cut to 10
        ' characters. A cut sets bLong for the warning below; for example, 12 characters keep the
        ' first 10.
        If e.WriteKanaName Then
            wkName = StrConv(e.KanaName.Trim, vbWide).Replace("　", " ")
            If Len(wkName) > 10 Then
                bLong = True
                wkName = Mid(wkName, 1, 10)
            End If
        End If

        wkWideName = StrConv(e.PatientName, vbWide).Trim.Replace("　", " ")
        ' When SearchedChar counts characters outside its accepted ranges, or widening produced a
        ' full-width question mark, the printed name is rebuilt from KanaName one character at a
        ' time through fn_GetChr. wkName is then cleared, so a kana row requested by WriteKanaName
        ' still prints but is empty. A long kana no longer triggers the warning by itself.
        If SearchedChar(e.PatientName.Trim) <> 0 Or wkWideName.Contains("？") Then
            e.PatientName = String.Empty
            strTxt = StrConv(e.KanaName, vbWide)
            For j = 1 To Len(strTxt)
                e.PatientName &= fn_GetChr(Mid(strTxt, j, 1))
            Next j
            wkName = String.Empty
            bLong = False
        End If

        ' Widened again so that both the original name and the rebuilt one share one form before
        ' the length check.
        e.PatientName = StrConv(e.PatientName, vbWide).Trim.Replace("　", " ")
        ' Names over 10 characters are cut to 10 and get the "e10" escape prefix; shorter names
        ' get "e20". The prefix is added after the length check, so it does not count toward the
        ' 10.
        If Len(e.PatientName.Trim) > 10 Then
            e.PatientName = Mid(e.PatientName, 1, 10)
            e.PatientName = ChrW(&H1B) & "e10" & e.PatientName
            bLong = True
        Else
            e.PatientName = ChrW(&H1B) & "e20" & e.PatientName
        End If

        ' One prompt covers both truncations. Declining aborts before the stripe is written.
        If bLong Then
            If MessageBox.Show("患者名" & IIf(e.WriteKanaName, "またはフリガナ", "") & "が長いため、全て印字することができません。" & vbNewLine & "このまま印字してもよろしいですか？", "確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                GoTo Check_Error
            End If
        End If

        ' Sets PatientID as text with its character count, passing 1 as the track. The data is
        ' then written, verified, and the verification results read back. Any native failure, or a
        ' non-zero sISO1, aborts before the card surface is touched.
        If Not Print_CRWResultFunction(CRWSetMSData(lhDev, iWinErr, hFunc, 1, Len(e.PatientID.ToString), e.PatientID.ToString), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        If Not Print_CRWResultFunction(CRWWriteMSData(lhDev, iWinErr, hFunc, 1), lhDev, hFunc, iWinErr) Then GoTo Check_Error

        If Not Print_CRWResultFunction(CRWMSDataVerify(lhDev, iWinErr, hFunc, 5), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        If Not Print_CRWResultFunction(CRWMSResultVerify(lhDev, iWinErr, hFunc, sISO1, sISO2, sISO3, sJIS2), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        If sISO1 <> 0 Then MsgBox("磁気データを書き込めません。再度処理をしてください。", vbCritical, "ｴﾗｰ") : GoTo Check_Error
        ' The erase and buffer clear come before the first CRWPrintData, so only the lines
        ' buffered below end up on the card.
        If Not Print_CRWResultFunction(CRWErasePrint(lhDev, iWinErr, hFunc), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        If Not Print_CRWResultFunction(CRWPrintBufferClear(lhDev, iWinErr, hFunc), lhDev, hFunc, iWinErr) Then GoTo Check_Error

        Dim rowPosition As Integer
        rowPosition = cardPrintStartPosition

        'カード印字開始
        Str = "カルテNo"
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error

        ' Right-aligns the chart number in 10 bytes: ten spaces are prefixed and the last 10
        ' Shift_JIS bytes kept. For example, "12345" gives five spaces then 12345, and
        ' "123456789012" keeps "3456789012".
        strMedicalNo = Space(10)
        strMedicalNo &= e.MedicalNo.Trim()
        enc = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim bytesMedicalNo As Byte() = enc.GetBytes(strMedicalNo)
        If bytesMedicalNo.Length >= 10 Then 'check against overflow
            strMedicalNo = enc.GetString(bytesMedicalNo, bytesMedicalNo.Length - 10, 10)
        End If
        logList.Add("Medical_no", strMedicalNo)
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 140, rowPosition, 1, strMedicalNo), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "Medical_no") : GoTo Check_Error
        rowPosition += 30
        If e.MedicalNo2 <> String.Empty Then
            ' Same right alignment, counted in characters instead of bytes. Space(10) & "987" has
            ' length 13, so Mid starts at 4 and takes 10, giving seven spaces then 987.
            strMedicalNo = Mid(Space(10) & e.MedicalNo2.Trim, Len(Space(10) & e.MedicalNo2.Trim) - 10 + 1, 10)
            logList.Add("MedicalNo2", strMedicalNo)
            If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 140, rowPosition, 1, strMedicalNo), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "MedicalNo2") : GoTo Check_Error
            rowPosition += 30
        End If
        If e.MedicalNo3 <> String.Empty Then
            strMedicalNo = Mid(Space(10) & e.MedicalNo3.Trim, Len(Space(10) & e.MedicalNo3.Trim) - 10 + 1, 10)
            logList.Add("MedicalNo3", strMedicalNo)
            If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 140, rowPosition, 1, strMedicalNo), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "MedicalNo3") : GoTo Check_Error
            rowPosition += 30
        End If
        ' Printed whenever WriteKanaName is set, even if wkName was cleared by the fallback above.
        If e.WriteKanaName Then
            logList.Add("wkKanaName", wkName)
            If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, wkName), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "wkKanaName") : GoTo Check_Error
            rowPosition += 30
        End If
        Dim wkSama As String
        ' The honorific carries its own "e00" escape prefix, separate from the prefix set before
        ' the name.
        wkSama = ChrW(&H1B) & "e00様"
        ' The honorific is appended after the name's prefix and length check, so it never counts
        ' toward the 10 characters.
        e.PatientName = e.PatientName & wkSama
        logList.Add("PatientName", e.PatientName.Trim)
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, e.PatientName.Trim), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "PatientName") : GoTo Check_Error
        ' The name row advances 60, twice the usual line step.
        rowPosition += 60

        Str = "今回発行P"
        ' isJalterel changes only the labels, the unit (マイル instead of P) and the value column (x
        ' 100 instead of 140). The amounts printed stay the same.
        If isJalterel Then
            Str = "発行"
        End If

        Dim pointUnit = "P"
        If isJalterel Then
            pointUnit = "マイル"
        End If

        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        ' Zero is spelled out as "0". Otherwise the "#,###,##0" format groups thousands, so 1234
        ' gives "1,234P", or "1,234マイル" with isJalterel. The text is padded left to 10 characters
        ' before printing at valuePosX.
        If e.AddingPoint = 0 Then
            Temp = "0" & pointUnit
        Else
            Temp = Format(e.AddingPoint, "#,###,##0") & pointUnit
        End If
        valuePosX = 140
        If isJalterel Then
            valuePosX = 100
        End If
        logList.Add("AddingPoint", Temp.PadLeft(10))
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, valuePosX, rowPosition, 1, Temp.PadLeft(10)), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "AddingPoint") : GoTo Check_Error
        rowPosition += 30

        Str = "今回使用P"
        If isJalterel Then
            Str = "使用"
        End If

        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        If e.UsedPoint = 0 Then
            Temp = "0" & pointUnit
        Else
            Temp = Format(e.UsedPoint, "#,###,##0") & pointUnit
        End If
        logList.Add("UsedPoint", Temp.PadLeft(10))
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, valuePosX, rowPosition, 1, Temp.PadLeft(10)), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "UsedPoint") : GoTo Check_Error
        rowPosition += 30

        Str = "現在P"
        If isJalterel Then
            Str = "残"
        End If

        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        ' The balance is always formatted, so zero prints as "0" and a negative value keeps its
        ' minus sign, for example "-5P".
        Dim wkBalance As String = Format(e.PointBalance, "#,###,##0") & pointUnit
        logList.Add("TotalPoint", wkBalance.PadLeft(10))
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, valuePosX, rowPosition, 1, wkBalance.PadLeft(10)), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "TotalPoint") : GoTo Check_Error
        rowPosition += 30

        ' ExpireDate is concatenated as it is, so its own text form decides what prints.
        Str = "有効期限  " & e.ExpireDate
        logList.Add("ExpireDate", Str)
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "ExpireDate") : GoTo Check_Error
        rowPosition += 35

        ' Deposit row only when WriteDeposit is set. For example, 50000 gives "50,000円", padded
        ' with four leading spaces to 11 characters and printed at x 115.
        If e.WriteDeposit Then
            Str = "前受金残"
            If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error
            Dim p As String = Format(e.Deposit, "#,###,##0") & "円"
            logList.Add("Deposit", p.PadLeft(11))
            If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 115, rowPosition, 1, p.PadLeft(11)), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "Deposit") : GoTo Check_Error
            rowPosition += 30
        End If

        Dim wkVisitedDate As String
        ' A DateTime compared with Nothing is compared with its default value, so an unset
        ' VisitedDate prints the label alone.
        If e.VisitedDate <> Nothing Then
            wkVisitedDate = "来院日　  " & Format(e.VisitedDate, "yyyy/MM/dd")
        Else
            wkVisitedDate = "来院日　"
        End If
        logList.Add("VisitedDate", wkVisitedDate)
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, wkVisitedDate), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "VisitedDate") : GoTo Check_Error
        rowPosition += 35

        Dim wkNextDate, wkNextTime As String
        ' The same default-value test applies here. An unset NextVisitDate prints blank date and
        ' time, but the title still prints and the rows still advance.
        If e.NextVisitDate <> Nothing Then
            wkNextDate = e.NextVisitDate.Date.ToString("yyyy/MM/dd")
            wkNextTime = e.NextVisitDate.ToString("HH:mm")
        Else
            wkNextDate = String.Empty
            wkNextTime = String.Empty
        End If

        ' The title comes from the caller unless isJalterel replaces it with a fixed label.
        Str = e.NextVisitTitle
        If isJalterel Then
            Str = "次回来院日時"

        End If

        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        rowPosition += 35


        logList.Add("NextVisitDate", wkNextDate)
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 40, rowPosition, 1, wkNextDate), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "NextVisitDate") : GoTo Check_Error
        logList.Add("NextVisitTime", wkNextTime)
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 210, rowPosition, 1, wkNextTime), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "NextVisitTime") : GoTo Check_Error
        rowPosition += 35

        ' Every message character goes through fn_GetChr, a letter and its voicing mark (ｶﾞ) as one
        ' pair; characters it does not map pass through unchanged.
        For j = 1 To Len(e.Message1)
            ' Example with "ｶﾞｲ": at j 1 the pair "ｶﾞ" maps to Chr(&HE) & "6^", so j skips the
            ' mark; at j 3 Mid returns just "ｲ", which maps to Chr(&HE) & "2". The inequality test
            ' works because every mapped result carries that extra leading character.
            Temp = Mid(e.Message1, j, 2)
            If fn_GetChr(Temp) <> Temp Then j += 1 Else Temp = Mid(e.Message1, j, 1)
            strMessage(1) &= fn_GetChr(Temp)
        Next j
        For j = 1 To Len(e.Message2)
            Temp = Mid(e.Message2, j, 2)
            If fn_GetChr(Temp) <> Temp Then j += 1 Else Temp = Mid(e.Message2, j, 1)
            strMessage(2) &= fn_GetChr(Temp)
        Next j
        For j = 1 To Len(e.Message3)
            Temp = Mid(e.Message3, j, 2)
            If fn_GetChr(Temp) <> Temp Then j += 1 Else Temp = Mid(e.Message3, j, 1)
            strMessage(3) &= fn_GetChr(Temp)
        Next j

        Str = strMessage(1)
        logList.Add("Message1", Str)
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 10, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "Message1") : GoTo Check_Error
        rowPosition += 30
        If e.MedicalNo2 = String.Empty Then
            If Not e.WriteDeposit OrElse Not e.WriteKanaName Then
                Str = strMessage(2)
                logList.Add("Message2", Str)
                If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 10, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "Message2") : GoTo Check_Error
                rowPosition += 30
            End If
            If Not e.WriteDeposit AndAlso Not e.WriteKanaName Then
                Str = strMessage(3)
                logList.Add("Message3", Str)
                If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 10, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then logList.Add(EXITSUB, "Message3") : GoTo Check_Error
                rowPosition += 30
            End If
        End If

        ' Prints everything buffered by CRWPrintData. The card stays inside; the caller ejects it.
        If Not Print_CRWResultFunction(CRWPrint(lhDev, iWinErr, hFunc, 7), lhDev, hFunc, iWinErr) Then GoTo Check_Error

' Reached both by falling through after CRWPrint and by every GoTo, so this is the cleanup for
' success and failure alike. A runtime error that jumped here is shown first. Then On Error GoTo 0,
' so an error in the cleanup itself goes to the caller instead of jumping back to this label.
Check_Error:
        If Err.Number <> 0 Then MsgBox(Err.Number & ":" & Err.Description & vbCrLf & "[PrintCard]", vbCritical, "ｴﾗｰ")
        On Error GoTo 0
        ' IsAllocated is False when the jump came before GCHandle.Alloc, so the Free call is
        ' skipped in that case.
        If pin.IsAllocated Then pin.Free()
        If hFunc <> 0 And lhDev <> 0 Then CRWCloseFunction(lhDev, hFunc)

    End Sub
    ''' <summary>
    ''' Takes the start status of a command already issued and the function handle it produced; the
    ''' caller's argument expression runs the command. A non-zero status shows the print-failure
    ''' message and returns False without polling. Otherwise it polls CRWResultFunction with no
    ''' count limit until it returns 0. lWinErr is passed by reference, so the caller's iWinErr
    ''' receives what each poll reports.
    ''' </summary>
    Private Shared Function Print_CRWResultFunction(ByVal iSts As Integer, ByVal lhDev As Integer, ByVal lFunction As Integer, ByRef lWinErr As Integer) As Boolean
        Dim result As Integer
        On Error GoTo Check_Error
        Print_CRWResultFunction = False
        If iSts <> 0 Then
            MsgBox("印字できません。再度処理をしてください。", vbCritical, "ｴﾗｰ")
            Exit Function
        Else
            Do
                result = CRWResultFunction(lhDev, lFunction, lWinErr)
                Application.DoEvents()
            Loop While result <> 0
        End If
        Return True
Check_Error:
        MsgBox(Err.Number & ":" & Err.Description & vbCrLf & "[Print_CRWResultFunction]", vbCritical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Maps one half-width katakana character, or a letter followed by its voicing mark such as
    ''' "ｶﾞ", to the character the table assigns and prefixes Chr(&amp;HE). Voiced pairs end in "^"
    ''' and semi-voiced pairs in "_", so "ｶ" gives Chr(&amp;HE) &amp; "6" and "ﾊﾟ" gives
    ''' Chr(&amp;HE) &amp; "J_". Anything unlisted, including two-character strings that are not a
    ''' pair, comes back unchanged, which callers use to tell mapped input apart.
    ''' </summary>
    Private Shared Function fn_GetChr(ByRef p_Str As String) As String

        Dim blnGaiji As Boolean = True
        Dim strRtn As String = p_Str
        On Error GoTo Check_Error

        Select Case p_Str
            Case "ｱ"    'ｱ
                strRtn = "1"
            Case "ｧ"    'ｧ
                strRtn = "'"
            Case "ｲ"    'ｲ
                strRtn = "2"
            Case "ｨ"    'ｨ
                strRtn = "("
            Case "ｳ"    'ｳ
                strRtn = "3"
            Case "ｩ"    'ｩ
                strRtn = ")"
            Case "ｴ"    'ｴ
                strRtn = "4"
            Case "ｪ"    'ｪ
                strRtn = "*"
            Case "ｵ"    'ｵ
                strRtn = "5"
            Case "ｫ"    'ｫ
                strRtn = "+"
            Case "ｶ"    'ｶ
                strRtn = "6"
            Case "ｶﾞ"     'ｶﾞ
                strRtn = "6^"
            Case "ｷ"    'ｷ
                strRtn = "7"
            Case "ｷﾞ"     'ｷﾞ
                strRtn = "7^"
            Case "ｸ"    'ｸ
                strRtn = "8"
            Case "ｸﾞ"     'ｸﾞ
                strRtn = "8^"
            Case "ｹ"    'ｹ
                strRtn = "9"
            Case "ｹﾞ"     'ｹﾞ
                strRtn = "9^"
            Case "ｺ"    'ｺ
                strRtn = ":"
            Case "ｺﾞ"     'ｺﾞ
                strRtn = ":^"
            Case "ｻ"    'ｻ
                strRtn = ";"
            Case "ｻﾞ"     'ｻﾞ
                strRtn = ";^"
            Case "ｼ"    'ｼ
                strRtn = "<"
            Case "ｼﾞ"     'ｼﾞ
                strRtn = "<^"
            Case "ｽ"    'ｽ
                strRtn = "="
            Case "ｽﾞ"     'ｽﾞ
                strRtn = "=^"
            Case "ｾ"    'ｾ
                strRtn = ">"
            Case "ｾﾞ"     'ｾﾞ
                strRtn = ">^"
            Case "ｿ"    'ｿ
                strRtn = "?"
            Case "ｿﾞ"     'ｿﾞ
                strRtn = "?^"
            Case "ﾀ"    'ﾀ
                strRtn = "@"
            Case "ﾀﾞ"     'ﾀﾞ
                strRtn = "@^"
            Case "ﾁ"    'ﾁ
                strRtn = "A"
            Case "ﾁﾞ"     'ﾁﾞ
                strRtn = "A^"
            Case "ﾂ"    'ﾂ
                strRtn = "B"
            Case "ﾂﾞ"     'ﾂﾞ
                strRtn = "B^"
            Case "ｯ"    'ｯ
                strRtn = "/"
            Case "ﾃ"    'ﾃ
                strRtn = "C"
            Case "ﾃﾞ"     'ﾃﾞ
                strRtn = "C^"
            Case "ﾄ"    'ﾄ
                strRtn = "D"
            Case "ﾄﾞ"     'ﾄﾞ
                strRtn = "D^"
            Case "ﾅ"    'ﾅ
                strRtn = "E"
            Case "ﾆ"    'ﾆ
                strRtn = "F"
            Case "ﾇ"    'ﾇ
                strRtn = "G"
            Case "ﾈ"    'ﾈ
                strRtn = "H"
            Case "ﾉ"    'ﾉ
                strRtn = "I"
            Case "ﾊ"    'ﾊ
                strRtn = "J"
            Case "ﾊﾞ"     'ﾊﾞ
                strRtn = "J^"
            Case "ﾊﾟ"     'ﾊﾟ
                strRtn = "J_"
            Case "ﾋ"        'ﾋ
                strRtn = "K"
            Case "ﾋﾞ"     'ﾋﾞ
                strRtn = "K^"
            Case "ﾋﾟ"     'ﾋﾟ
                strRtn = "K_"
            Case "ﾌ"    'ﾌ
                strRtn = "L"
            Case "ﾌﾞ"     'ﾌﾞ
                strRtn = "L^"
            Case "ﾌﾟ"     'ﾌﾟ
                strRtn = "L_"
            Case "ﾍ"    'ﾍ
                strRtn = "M"
            Case "ﾍﾞ"     'ﾍﾞ
                strRtn = "M^"
            Case "ﾍﾟ"     'ﾍﾟ
                strRtn = "M_"
            Case "ﾎ"    'ﾎ
                strRtn = "N"
            Case "ﾎﾞ"     'ﾎﾞ
                strRtn = "N^"
            Case "ﾎﾟ"     'ﾎﾟ
                strRtn = "N_"
            Case "ﾏ"    'ﾏ
                strRtn = "O"
            Case "ﾐ"    'ﾐ
                strRtn = "P"
            Case "ﾑ"    'ﾑ
                strRtn = "Q"
            Case "ﾒ"    'ﾒ
                strRtn = "R"
            Case "ﾓ"    'ﾓ
                strRtn = "S"
            Case "ﾔ"    'ﾔ
                strRtn = "T"
            Case "ｬ"    'ｬ
                strRtn = ","
            Case "ﾕ"    'ﾕ
                strRtn = "U"
            Case "ｭ"    'ｭ
                strRtn = "-"
            Case "ﾖ"    'ﾖ
                strRtn = "V"
            Case "ｮ"    'ｮ
                strRtn = "."
            Case "ﾗ"    'ﾗ
                strRtn = "W"
            Case "ﾘ"    'ﾘ
                strRtn = "X"
            Case "ﾙ"    'ﾙ
                strRtn = "Y"
            Case "ﾚ"    'ﾚ
                strRtn = "Z"
            Case "ﾛ"    'ﾛ
                strRtn = "["
            Case "ﾜ"    'ﾜ
                strRtn = "\"
            Case "ｦ"    'ｦ
                strRtn = "&"
            Case "ﾝ"    'ﾝ
                strRtn = "]"
            Case "ｰ"    'ｰ
                strRtn = "0"
            ' Unlisted input clears blnGaiji, so p_Str is returned as it came, without the prefix.
            Case Else
                blnGaiji = False
        End Select

        If blnGaiji Then
            Return Chr(&HE) & strRtn
        Else
            Return strRtn
        End If

' Reached only by a runtime error, since both branches above return. Shows the error and returns
' strRtn.
Check_Error:
        MsgBox(Err.Number & ":" & Err.Description & vbCrLf & "[fn_GetChr]", vbCritical, "")
        Return strRtn
    End Function
    ''' <summary>
    ''' Counts characters that none of the accepted ranges below admit. Full-width spaces are
    ''' removed first, then each remaining character goes through the range chain. PrintCard and
    ''' PrintCardNoPoint switch to the kana name on any non-zero count; an empty or all-space string
    ''' gives 0.
    ''' </summary>
    Public Shared Function SearchedChar(ByRef sBuff As String) As Short
        Dim count As Integer = 0
        Dim i As Integer = 0
        Dim intCode As Integer = 0
        Dim strBuff As String = ""
        Dim strChar As String = ""
        Dim byteWork() As Byte

        strBuff = sBuff '検索バッファにコピー
        strBuff = Replace(strBuff, "　", "")  '全角スペースを除去

        For i = 1 To Len(strBuff)         '長さ分回す
            strChar = Mid(strBuff, i, 1)  '１文字取り出し
            ' Asc gives the character's code in the system ANSI code page, and that is the value
            ' the range tests compare.
            intCode = Asc(strChar)        '文字コードチェック

            ' Empty branches mean the character is accepted: a character inside any listed range
            ' adds nothing to count.
            If Asc(Mid(strBuff, i, 1)) >= &H829FS And Asc(Mid(strBuff, i, 1)) <= &H82F1S Then
            ElseIf Asc(Mid(strBuff, i, 1)) >= &H8341S And Asc(Mid(strBuff, i, 1)) <= &H8393S Then

            ElseIf Asc(Mid(strBuff, i, 1)) >= &H824FS And Asc(Mid(strBuff, i, 1)) <= &H8258S Then

            ElseIf Asc(Mid(strBuff, i, 1)) >= &H8260S And Asc(Mid(strBuff, i, 1)) <= &H8279S Then

            ElseIf Asc(Mid(strBuff, i, 1)) >= &H8148S And Asc(Mid(strBuff, i, 1)) <= &H8194S Then

            ElseIf Asc(Mid(strBuff, i, 1)) = &H8396S Then

            ElseIf System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(Chr(intCode)) = 2 Then
                ' Only characters that encode to two Shift_JIS bytes reach these lead and trail
                ' byte tests; other characters outside the listed ranges are never counted. Lead
                ' byte &H90 is accepted by the first interval. Lead &HEA with trail &HB0, and any
                ' lead &HF0, fall through to the count.
                byteWork = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(strChar)
                If byteWork(0) >= &H88 And byteWork(0) < &H98 Then
                ElseIf byteWork(0) = &H98 And byteWork(1) <= &H72 Then
                ElseIf byteWork(0) >= &H98 And byteWork(0) < &HEA Then
                ElseIf byteWork(0) = &HEA And byteWork(1) <= &HA4 Then
                Else
                    count = count + 1
                End If
            End If

        Next

        Return count
    End Function

#Region "ポイント加算、使用対象外"
    ''' <summary>
    ''' Same device flow as WritePointCard, calling PrintCardNoPoint instead and logging nothing. An
    ''' omitted cardPrintStartPosition is Nothing for an Integer, which is 0, so printing then
    ''' starts at the top offset.
    ''' </summary>
    Public Shared Sub WritePointCardNoPoint(ByVal sender As Object, ByVal e As WritePointCardEventArgs, Optional ByVal cardPrintStartPosition As Integer = Nothing)
        Dim iRet As Integer
        Dim hFunc As Integer
        Dim hFunc1 As Integer
        Dim iWinErr As Integer, result As Short
        Dim lpszDevice As String
        Dim count As Long = 0
        On Error GoTo Check_Error

        If Now.Date < e.StartDate.Date Then
            MessageBox.Show("ポイントカード開始日以前の発行はできません。")
            Exit Sub
        End If

        If MessageBox.Show("ポイントカードを印字します。よろしいですか？", "カード印字", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then Exit Sub

        If USEDEVICE = "0" Then
            lpszDevice = DEVICE
            If CRWOpenDevice(lpszDevice) <> -1 Then
                If CRWGetDeviceHandle(lhDev) = 0 Then

                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If

            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                Exit Sub
            End If
        Else
            lpszDevice = SERIAL_NO
            If CRWOpenDevice(lpszDevice) <> -1 Then
                If CRWGetDeviceHandle(lhDev) = 0 Then

                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If
            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                Exit Sub
            End If
        End If

        If USEDEVICE = "0" Then
            ' A port-setting failure closes the device through Device_Close and resets blnini.
            If Not ポート設定() Then GoTo Device_Close
        End If

        'イニシャライズ処理
        If Not blnini Then
            result = CRWInitial(lhDev, iWinErr, hFunc1, 0)
            If result = 0 Then
                Do
                    If count > 100 Then Exit Do
                    iRet = CRWResultFunction(lhDev, hFunc1, iWinErr)
                    Application.DoEvents()
                    count += 1
                Loop While iRet <> 0
            End If
            ' As in WritePointCard, iRet keeps its default 0 when CRWInitial refused, so result
            ' alone decides then.
            If result <> 0 Or iWinErr <> 0 Or iRet = 997 Then
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                GoTo Device_Close
            End If
            blnini = True
        End If

        If Not コマンド_カード待ち() Then GoTo Device_Close

        ' As with PrintCard, the card is ejected whatever PrintCardNoPoint managed to do.
        PrintCardNoPoint(sender, e, cardPrintStartPosition)
        'カード取り出し
        result = CRWCardOut(lhDev, iWinErr, hFunc, 1)
        If result = 0 Then
            Do
                iRet = CRWResultFunction(lhDev, hFunc, iWinErr)
                Application.DoEvents()
            Loop While iRet <> 0
        End If

Device_Close:
        If CRWGetDeviceHandle(lhDev) <= 0 Then
            CRWCloseDevice(lhDev)
            lhDev = 0
        Else
            lhDev = CRWGetDeviceHandle(lhDev)
            CRWCloseDevice(lhDev)
            lhDev = 0
        End If
        blnini = False

        Exit Sub
' Entered only through a runtime error. Closes lhDev directly when non-zero and clears blnini.
Check_Error:
        MsgBox(Err.Number & ":" & Err.Description & vbCrLf & "[cmdPoint_Click]", vbCritical, "ｴﾗｰ")
        If lhDev <> 0 Then CRWCloseDevice(lhDev) : lhDev = 0
        blnini = False
        Exit Sub


    End Sub
    ''' <summary>
    ''' Same stripe read, owner check, ID write and verify as PrintCard. It then prints only the
    ''' chart numbers, optional kana, name, visit date, next visit and messages. It skips the point,
    ''' expiry and deposit rows and adds a 30-unit gap after the visit date and another after the
    ''' next-visit date and time.
    ''' </summary>
    Private Shared Sub PrintCardNoPoint(ByVal sender As Object, ByVal e As WritePointCardEventArgs, ByVal cardPrintStartPosition As Integer)
        Dim hFunc As Integer, lpbData As Integer
        Dim DataSize As Integer
        Dim iWinErr As Integer
        Dim strMedicalNo As String = ""
        Dim byteWork(4096) As Byte
        Dim wkWideName As String
        Dim Str As String
        Dim pin As System.Runtime.InteropServices.GCHandle
        Dim enc As System.Text.Encoding

        Dim sISO1 As Integer = 0
        Dim sISO2 As Integer = 0
        Dim sISO3 As Integer = 0
        Dim sJIS2 As Integer = 0
        Dim j As Short
        Dim strTxt As String
        Dim strMessage(3) As String
        Dim wkName As String = ""
        Dim bLong As Boolean
        Dim Temp As String

        On Error GoTo Check_Error

        'リードMS
        If Not Print_CRWResultFunction(CRWReadMSData(lhDev, iWinErr, hFunc, 10, 0), lhDev, hFunc, iWinErr) Then GoTo Check_Error

        'GetMSData
        Dim asciiEnc As New System.Text.ASCIIEncoding()
        pin = System.Runtime.InteropServices.GCHandle.Alloc(byteWork, System.Runtime.InteropServices.GCHandleType.Pinned)
        lpbData = pin.AddrOfPinnedObject().ToInt32()

        If Not Print_CRWResultFunction(CRWGetMSData(lhDev, iWinErr, hFunc, 10, DataSize, lpbData), lhDev, hFunc, iWinErr) Then GoTo Check_Error

        Dim strCardPatientNo As String = asciiEnc.GetString(byteWork, 0, Math.Max(0, Math.Min(DataSize, byteWork.Length)))
#Region "カード番号の確認"
        If strCardPatientNo <> "" Then
            If strCardPatientNo <> e.PatientID.ToString Then
                GoTo printed
            End If
        End If
        GoTo notPrinted
printed:
        If MessageBox.Show("カードが違います。上書きしてもよろしいですか？", "確認", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
            GoTo Check_Error
        End If
notPrinted:
#End Region
        wkName = String.Empty
        If e.WriteKanaName Then
            wkName = StrConv(e.KanaName.Trim, vbWide).Replace("　", " ")
            If Len(wkName) > 10 Then
                bLong = True
                wkName = Mid(wkName, 1, 10)
            End If
        End If

        wkWideName = StrConv(e.PatientName, vbWide).Trim.Replace("　", " ")
        If SearchedChar(e.PatientName.Trim) <> 0 Or wkWideName.Contains("？") Then
            e.PatientName = String.Empty

            strTxt = StrConv(e.KanaName, vbWide)
            For j = 1 To Len(strTxt)
                e.PatientName &= fn_GetChr(Mid(strTxt, j, 1))
            Next j
            wkName = String.Empty
            bLong = False
        End If

        e.PatientName = StrConv(e.PatientName, vbWide).Trim.Replace("　", " ")
        If Len(e.PatientName.Trim) > 10 Then
            e.PatientName = Mid(e.PatientName, 1, 10)
            e.PatientName = ChrW(&H1B) & "e10" & e.PatientName
            bLong = True
        Else
            e.PatientName = ChrW(&H1B) & "e20" & e.PatientName
        End If

        If bLong Then
            If MessageBox.Show("患者名" & IIf(e.WriteKanaName, "またはフリガナ", "") & "が長いため、全て印字することができません。" & vbNewLine & "このまま印字してもよろしいですか？", "確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                GoTo Check_Error
            End If
        End If

        If Not Print_CRWResultFunction(CRWSetMSData(lhDev, iWinErr, hFunc, 1, Len(e.PatientID.ToString), e.PatientID.ToString), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        If Not Print_CRWResultFunction(CRWWriteMSData(lhDev, iWinErr, hFunc, 1), lhDev, hFunc, iWinErr) Then GoTo Check_Error

        If Not Print_CRWResultFunction(CRWMSDataVerify(lhDev, iWinErr, hFunc, 5), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        If Not Print_CRWResultFunction(CRWMSResultVerify(lhDev, iWinErr, hFunc, sISO1, sISO2, sISO3, sJIS2), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        If sISO1 <> 0 Then MsgBox("磁気データを書き込めません。再度処理をしてください。", vbCritical, "ｴﾗｰ") : GoTo Check_Error
        If Not Print_CRWResultFunction(CRWErasePrint(lhDev, iWinErr, hFunc), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        If Not Print_CRWResultFunction(CRWPrintBufferClear(lhDev, iWinErr, hFunc), lhDev, hFunc, iWinErr) Then GoTo Check_Error

        Dim rowPosition As Integer
        rowPosition = cardPrintStartPosition

        'カード印字開始
        Str = "カルテNo"
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error

        strMedicalNo = Space(10)
        strMedicalNo &= e.MedicalNo.Trim()
        enc = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim bytesMedicalNo As Byte() = enc.GetBytes(strMedicalNo)
        If bytesMedicalNo.Length >= 10 Then 'check against overflow
            strMedicalNo = enc.GetString(bytesMedicalNo, bytesMedicalNo.Length - 10, 10)
        End If
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 140, rowPosition, 1, strMedicalNo), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        rowPosition += 30
        If e.MedicalNo2 <> String.Empty Then
            strMedicalNo = Mid(Space(10) & e.MedicalNo2.Trim, Len(Space(10) & e.MedicalNo2.Trim) - 10 + 1, 10)
            If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 140, rowPosition, 1, strMedicalNo), lhDev, hFunc, iWinErr) Then GoTo Check_Error
            rowPosition += 30
        End If
        If e.MedicalNo3 <> String.Empty Then
            strMedicalNo = Mid(Space(10) & e.MedicalNo3.Trim, Len(Space(10) & e.MedicalNo3.Trim) - 10 + 1, 10)
            If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 140, rowPosition, 1, strMedicalNo), lhDev, hFunc, iWinErr) Then GoTo Check_Error
            rowPosition += 30
        End If
        If e.WriteKanaName Then
            If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, wkName), lhDev, hFunc, iWinErr) Then GoTo Check_Error
            rowPosition += 30
        End If
        Dim wkSama As String
        ' Unlike PrintCard, a full-width space sits between the prefix and 様.
        wkSama = ChrW(&H1B) & "e00　様"
        e.PatientName = e.PatientName & wkSama
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, e.PatientName.Trim), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        rowPosition += 60

        Dim wkVisitedDate As String
        If e.VisitedDate <> Nothing Then
            wkVisitedDate = "来院日　  " & Format(e.VisitedDate, "yyyy/MM/dd")
        Else
            wkVisitedDate = "来院日　"
        End If

        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, wkVisitedDate), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        rowPosition += 35

        ' Gap after the visit date; no row prints at this offset.
        rowPosition += 30

        Dim wkNextDate, wkNextTime As String
        If e.NextVisitDate <> Nothing Then
            wkNextDate = e.NextVisitDate.Date.ToString("yyyy/MM/dd")
            wkNextTime = e.NextVisitDate.ToString("HH:mm")
        Else
            wkNextDate = String.Empty
            wkNextTime = String.Empty
        End If

        Str = e.NextVisitTitle
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 0, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        rowPosition += 35

        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 40, rowPosition, 1, wkNextDate), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 210, rowPosition, 1, wkNextTime), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        rowPosition += 35


        rowPosition += 30

        For j = 1 To Len(e.Message1)
            Temp = Mid(e.Message1, j, 2)
            If fn_GetChr(Temp) <> Temp Then j += 1 Else Temp = Mid(e.Message1, j, 1)
            strMessage(1) &= fn_GetChr(Temp)
        Next j
        For j = 1 To Len(e.Message2)
            Temp = Mid(e.Message2, j, 2)
            If fn_GetChr(Temp) <> Temp Then j += 1 Else Temp = Mid(e.Message2, j, 1)
            strMessage(2) &= fn_GetChr(Temp)
        Next j
        For j = 1 To Len(e.Message3)
            Temp = Mid(e.Message3, j, 2)
            If fn_GetChr(Temp) <> Temp Then j += 1 Else Temp = Mid(e.Message3, j, 1)
            strMessage(3) &= fn_GetChr(Temp)
        Next j

        Str = strMessage(1)
        If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 10, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error
        rowPosition += 30
        ' Same message-line rule as PrintCard. WriteDeposit is still consulted here, although no
        ' deposit row prints in this routine.
        If e.MedicalNo2 = String.Empty Then
            If Not e.WriteDeposit OrElse Not e.WriteKanaName Then
                Str = strMessage(2)
                If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 10, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error
                rowPosition += 30
            End If
            If Not e.WriteDeposit AndAlso Not e.WriteKanaName Then
                Str = strMessage(3)
                If Not Print_CRWResultFunction(CRWPrintData(lhDev, iWinErr, hFunc, 10, rowPosition, 1, Str), lhDev, hFunc, iWinErr) Then GoTo Check_Error
                rowPosition += 30
            End If
        End If
        If Not Print_CRWResultFunction(CRWPrint(lhDev, iWinErr, hFunc, 7), lhDev, hFunc, iWinErr) Then GoTo Check_Error

' Cleanup for every exit, as in PrintCard: show a runtime error if one occurred, free the pin,
' close the last function handle.
Check_Error:
        If Err.Number <> 0 Then MsgBox(Err.Number & ":" & Err.Description & vbCrLf & "[PrintCardNoPoint]", vbCritical, "ｴﾗｰ")
        On Error GoTo 0
        If pin.IsAllocated Then pin.Free()
        If hFunc <> 0 And lhDev <> 0 Then CRWCloseFunction(lhDev, hFunc)

    End Sub
#End Region


    ''' <summary>
    ''' Polled by every wait loop with the device handle and the function handle a command returned.
    ''' A return of 0 ends each loop, and the Windows error code comes back through lpdwWinErr.
    ''' </summary>
    Public Declare Function CRWResultFunction Lib "PosCrw.dll" Alias "_CRWResultFunction@12" ( _
        ByVal hDev As Integer, _
        ByVal hFunction As Integer, _
        ByRef lpdwWinErr As Integer _
        ) As Integer

    Public Declare Function CRWCountOpen Lib "PosCrw.dll" Alias "_CRWCountOpen@0" () As Integer
    ''' <summary>
    ''' The callers here treat a return of -1 as failure to open.
    ''' </summary>
    Public Declare Function CRWOpenDevice Lib "PosCrw.dll" Alias "_CRWOpenDevice@4" (ByVal lpszDevice As String) As Integer
    Public Declare Function CRWCloseDevice Lib "PosCrw.dll" Alias "_CRWCloseDevice@4" (ByVal hDev As Integer) As Integer
    Public Declare Function CRWGetDeviceName Lib "PosCrw.dll" Alias "_CRWGetDeviceName@12" (ByVal hDev As Integer, ByVal lpszDevice As String, ByRef lpdwSize As Integer) As Integer
    ''' <summary>
    ''' Called with the current lhDev as dwNumber. Callers keep lhDev when it returns 0 and
    ''' otherwise adopt its result.
    ''' </summary>
    Public Declare Function CRWGetDeviceHandle Lib "PosCrw.dll" Alias "_CRWGetDeviceHandle@4" (ByVal dwNumber As Integer) As Integer
    Public Declare Function CRWGetCommDCBState Lib "PosCrw.dll" Alias "_CRWGetCommDCBState@8" (ByVal hDev As Integer, ByRef lpDCB As CRW_DCB) As Integer
    Public Declare Function CRWSetCommDCBState Lib "PosCrw.dll" Alias "_CRWSetCommDCBState@8" (ByVal hDev As Integer, ByRef lpDCB As CRW_DCB) As Integer
    ''' <summary>
    ''' From here on, commands take lpdwRet and lphFunction by reference and return a start status.
    ''' The callers treat 0 as started and then poll the function handle that came back.
    ''' </summary>
    Public Declare Function CRWInitial Lib "PosCrw.dll" Alias "_CRWInitial@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwMode As Integer) As Integer
    Public Declare Function CRWReadStatus Lib "PosCrw.dll" Alias "_CRWReadStatus@28" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef hFunction As Integer, ByRef lpdwCard As Integer, ByRef lpdwTemp As Integer, ByRef lpdwPos As Integer, ByRef lpdwGate As Integer) As Integer
    Public Declare Function CRWReadVersion Lib "PosCrw.dll" Alias "_CRWReadVersion@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef hFunction As Integer, ByVal lpszName As Object, ByVal lpszVersion As Object) As Integer
    Public Declare Function CRWGetMode Lib "PosCrw.dll" Alias "_CRWGetMode@40" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef hFunction As Integer, ByRef lpdwReadTrack As Integer, ByRef lpdwReadRetry As Integer, ByRef lpdwWriteTrack As Integer, ByRef lpdwWriteRetry As Integer, ByRef lpdwMagnetic As Integer, ByRef lpdwAntiMagnetic As Integer, ByRef lpdwCleaning As Integer) As Integer
    Public Declare Function CRWSetMode Lib "PosCrw.dll" Alias "_CRWSetMode@40" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef hFunction As Integer, ByRef lpdwReadTrack As Integer, ByRef lpdwReadRetry As Integer, ByRef lpdwWriteTrack As Integer, ByRef lpdwWriteRetry As Integer, ByRef lpdwMagnetic As Integer, ByRef lpdwAntiMagnetic As Integer, ByRef lpdwCleaning As Integer) As Integer
    Public Declare Function CRWReadPass Lib "PosCrw.dll" Alias "_CRWReadPass@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef hFunction As Integer, ByRef lpdwRetCount As Integer) As Integer
    Public Declare Function CRWWaitForCard Lib "PosCrw.dll" Alias "_CRWWaitForCard@12" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer) As Integer
    Public Declare Function CRWLEDCtrl Lib "PosCrw.dll" Alias "_CRWLEDCtrl@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwLed1 As Integer, ByVal dwLed2 As Integer) As Integer
    Public Declare Function CRWHeadCleaning Lib "PosCrw.dll" Alias "_CRWHeadCleaning@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwMode As Integer) As Integer
    Public Declare Function CRWBuzzerCtrl Lib "PosCrw.dll" Alias "_CRWBuzzerCtrl@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwOnTime As Integer, ByVal dwOffTime As Integer, ByVal dwRpt As Integer) As Integer
    Public Declare Function CRWCardOut Lib "PosCrw.dll" Alias "_CRWCardOut@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwMode As Integer) As Integer
    Public Declare Function CRWCardMove Lib "PosCrw.dll" Alias "_CRWCardMove@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwMode As Integer) As Integer
    Public Declare Function CRWGetPrintMode Lib "PosCrw.dll" Alias "_CRWGetPrintMode@60" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwKanji As Integer, ByRef lpdwFontType As Integer, ByRef lpdwSSpace As Integer, ByRef lpdwWSpace As Integer, ByRef lpdwSpace As Integer, ByRef lpdwPrintPower As Integer, ByRef lpdwErasePower As Integer, ByRef lpdwPrintComp As Integer, ByRef lpdwPosComp As Integer, ByRef lpdwPosS As Integer, ByRef lpdwPosE As Integer, ByRef lpdwHeadWidth As Integer) As Integer
    Public Declare Function CRWSetPrintMode Lib "PosCrw.dll" Alias "_CRWSetPrintMode@56" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwKanji As Integer, ByRef lpdwFontType As Integer, ByRef lpdwSSpace As Integer, ByRef lpdwWSpace As Integer, ByRef lpdwSpace As Integer, ByRef lpdwPrintPower As Integer, ByRef lpdwErasePower As Integer, ByRef lpdwPrintComp As Integer, ByRef lpdwPosComp As Integer, ByRef lpdwPosS As Integer, ByRef lpdwPosE As Integer) As Integer
    Public Declare Function CRWPrintBufferClear Lib "PosCrw.dll" Alias "_CRWPrintBufferClear@12" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer) As Integer
    Public Declare Function CRWCardCancel Lib "PosCrw.dll" Alias "_CRWCardCancel@12" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer) As Integer
    ''' <summary>
    ''' LPStr marshals the text in the system ANSI code page, so full-width characters and the
    ''' control prefixes reach the device as code-page bytes.
    ''' </summary>
    Public Declare Function CRWPrintData Lib "PosCrw.dll" Alias "_CRWPrintData@28" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwPosX As Integer, ByVal dwPosY As Integer, ByVal dwStyle As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpszString As String) As Integer
    Public Declare Function CRWPrint Lib "PosCrw.dll" Alias "_CRWPrint@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer) As Integer
    Public Declare Function CRWPrintDataSeq Lib "PosCrw.dll" Alias "_CRWPrintDataSeq@28" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwPosX As Integer, ByVal dwPosY As Integer, ByVal dwStyle As Integer, ByVal lpszString As String) As Integer
    Public Declare Function CRWPrintSeq Lib "PosCrw.dll" Alias "_CRWPrintSeq@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer, ByRef lpdwMove As Integer) As Integer
    ''' <summary>
    ''' dwTrack and dwMove are ByRef, so the constants the callers pass travel as pointers to
    ''' temporary copies.
    ''' </summary>
    Public Declare Function CRWReadMSData Lib "PosCrw.dll" Alias "_CRWReadMSData@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef dwTrack As Integer, ByRef dwMove As Integer) As Integer
    Public Declare Function CRWErasePrint Lib "PosCrw.dll" Alias "_CRWErasePrint@12" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer) As Integer
    Public Declare Function CRWMSDataVerify Lib "PosCrw.dll" Alias "_CRWMSDataVerify@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer) As Integer
    Public Declare Function CRWMSResultVerify Lib "PosCrw.dll" Alias "_CRWMSResultVerify@28" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwISO1 As Integer, ByRef lpdwISO2 As Integer, ByRef lpdwISO3 As Integer, ByRef lpdwJIS2 As Integer) As Integer
    Public Declare Function CRWRegWGaiji Lib "PosCrw.dll" Alias "_CRWRegWGaiji@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwDot As Integer, ByVal dwRegNo As Integer, ByRef lpChrData As Byte) As Integer
    Public Declare Function CRWRegSGaiji Lib "PosCrw.dll" Alias "_CRWRegSGaiji@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwDot As Integer, ByVal dwRegNo As Integer, ByRef lpChrData As Byte) As Integer
    ''' <summary>
    ''' Takes the data as an ANSI string, with its length passed separately. PrintCard passes the
    ''' Len of the PatientID text.
    ''' </summary>
    Public Declare Function CRWSetMSData Lib "PosCrw.dll" Alias "_CRWSetMSData@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwTrack As Integer, ByVal dwDataSize As Integer, ByVal lpbdata As String) As Integer
    Public Declare Function CRWWriteMSData Lib "PosCrw.dll" Alias "_CRWWriteMSData@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer) As Integer
    Public Declare Function CRWWriteMSSeq Lib "PosCrw.dll" Alias "_CRWWriteMSSeq@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer, ByRef lpdwMove As Integer) As Integer
    ''' <summary>
    ''' Takes the destination buffer as an address in an Integer, which PrintCard obtains from a
    ''' pinned GCHandle. dwDataSize returns the byte count written.
    ''' </summary>
    Public Declare Function CRWGetMSData Lib "PosCrw.dll" Alias "_CRWGetMSData@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef dwTrack As Integer, ByRef dwDataSize As Integer, ByVal lpbdata As Integer) As Integer
    ''' <summary>
    ''' Releases a function handle. PrintCard, PrintCardNoPoint and the card wait call it in their
    ''' cleanup.
    ''' </summary>
    Public Declare Function CRWCloseFunction Lib "PosCrw.dll" Alias "_CRWCloseFunction@8" (ByVal hDev As Integer, ByVal hFunction As Integer) As Integer
    Public Declare Function CRWReadMSSeq Lib "PosCrw.dll" Alias "_CRWReadMSSeq@32" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef dwTrack As Integer, ByRef lpdwResultVerify As Integer, ByRef dwMove As Integer, ByRef dwDataSize As Integer, ByVal lpbdata As Integer) As Integer
    Public Declare Function CRWDLLVersion Lib "PosCrw.dll" Alias "_CRWDLLVersion@0" () As Integer
    Public Declare Function CRWPrintDotImage Lib "PosCrw.dll" Alias "_CRWPrintDotImage@32" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwPosX As Integer, ByVal dwPosY As Integer, ByVal dwWidth As Integer, ByVal dwSize As Integer, ByRef lpChrData As Byte) As Integer
End Class
