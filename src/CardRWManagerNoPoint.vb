' Drives a card reader/writer through a native DLL to test the connection and to issue patient
' cards. Initialize stores the serial-port settings. PointCard_connect and WritePointCard both
' open the device by address or by serial number and apply those settings through ポート設定 in address
' mode. They then run the initial command once, using the shared lhDev handle and blnini flag.
' WritePointCard goes on to wait for a card, call PrintCard to write the patient ID to the
' magnetic stripe and print the card face, and eject the card. Each asynchronous DLL call returns
' a function handle that is polled with CRWResultFunction until it reports 0, pumping UI messages
' between polls.
#Region "インポート"
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
#End Region

''' <summary>
''' Holds only Shared members, so every caller in the process works on the same device handle and
''' settings, and two operations can't overlap safely on one device.
''' </summary>
Public Class CardRWManagerNoPoint

	''' <summary>
	''' Device handle used by every DLL call here. It is set when the device is opened and reset to
	''' 0 each time the device is closed, so 0 means "not open" for the error handlers.
	''' </summary>
	Public Shared lhDev As Integer
	''' <summary>
	''' True once CRWInitial has succeeded for the open device. Every close path resets it to False,
	''' so the next connect or write runs the initial command again.
	''' </summary>
	Public Shared blnini As Boolean

    ''' <summary>
    ''' Settings copied in by Initialize. DATABIT and STOPBIT stay strings until ポート設定 converts them
    ''' with CByte. USEDEVICE "0" selects opening by DEVICE (address); any other value selects
    ''' SERIAL_NO.
    ''' </summary>
    Private Shared m_BAUDLATE As Int32
    Private Shared m_PARTY As String
    Private Shared m_DATABIT As String
    Private Shared m_STOPBIT As String
    Private Shared m_DEVICE As String
    Private Shared m_SERIAL_NO As String
    Private Shared m_USEDEVICE As String

    ''' <summary>
    ''' The properties are read-only; Initialize is the only code that writes these values.
    ''' </summary>
    Public Shared ReadOnly Property BAUDLATE() As Int32
        Get
            Return m_BAUDLATE
        End Get
    End Property
    Public Shared ReadOnly Property PARTY() As String
        Get
            Return m_PARTY
        End Get
    End Property
    Public Shared ReadOnly Property DATABIT() As String
        Get
            Return m_DATABIT
        End Get
    End Property
    Public Shared ReadOnly Property STOPBIT() As String
        Get
            Return m_STOPBIT
        End Get
    End Property
    Public Shared ReadOnly Property DEVICE() As String
        Get
            Return m_DEVICE
        End Get
    End Property
    Public Shared ReadOnly Property SERIAL_NO() As String
        Get
            Return m_SERIAL_NO
        End Get
    End Property
    Public Shared ReadOnly Property USEDEVICE() As String
        Get
            Return m_USEDEVICE
        End Get
    End Property

    ''' <summary>
    ''' Stores the values without validation or device access. A bad value shows up only later: for
    ''' example, a non-numeric DATABIT makes CByte fail inside ポート設定, which reports the error and
    ''' returns False. Call this before PointCard_connect or WritePointCard, since both read these
    ''' settings.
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

    ''' <summary>
    ''' Connection test that opens, configures and initializes the device, then closes it and
    ''' reports success. On every failure after the open it shows a message, closes the device,
    ''' zeroes lhDev and returns. When the open itself fails, nothing has been opened, so it returns
    ''' without a close.
    ''' </summary>
    Public Shared Sub PointCard_connect()

        Dim lp As Long
		Dim iSts As Short
		Dim dwParam As Integer
		Dim dwMode As Integer
		Dim lFunction As Integer
		Dim lWinErr As Integer
		Dim dwRet As Integer

        '動作確認
		lp = 0
        ' CRWOpenDevice returns -1 when the device can't be opened. On success, a nonzero result
        ' of CRWGetDeviceHandle(lhDev) replaces lhDev; a zero result leaves lhDev as it was.
        If USEDEVICE = "0" Then
            'アドレス番号
            If CRWOpenDevice(DEVICE) <> -1 Then
                If CRWGetDeviceHandle(lhDev) <> 0 Then
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If
            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                Exit Sub
            End If
        Else
            'シリアル番号
            If CRWOpenDevice(SERIAL_NO) <> -1 Then
                If CRWGetDeviceHandle(lhDev) <> 0 Then
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If
            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                Exit Sub
            End If
        End If

        ' The port is configured only in address mode; serial-number mode keeps the device's own
        ' settings. If configuration fails, the device is closed and lhDev zeroed before
        ' returning.
        If USEDEVICE = "0" Then
            'ポート設定
            If Not ポート設定() Then Call CRWCloseDevice(lhDev) : lhDev = 0 : Exit Sub
        End If

        ' CRWInitial is skipped when blnini is already True. Because each exit below resets the
        ' flag, it normally runs on every call.
        If blnini = False Then
            'カード処理開始
            dwMode = 0
            ' dwMode 0 is passed as the mode argument. The call returns a status, and through
            ' lFunction it returns the function handle that the loop below polls.
            iSts = CRWInitial(lhDev, dwRet, lFunction, dwMode)
            If iSts <> 0 Then
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                ' Both branches close the device and zero lhDev. When the handle lookup returns a
                ' positive value, lhDev is first replaced by that value, so the handle that gets
                ' closed is the looked-up one.
                If CRWGetDeviceHandle(lhDev) <= 0 Then
                    Call CRWCloseDevice(lhDev) : lhDev = 0
                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                    Call CRWCloseDevice(lhDev) : lhDev = 0
                End If
                blnini = False
                Exit Sub
            Else
                ' Polls at most 101 times, because lp is checked before each poll and stops once
                ' it exceeds 100. DoEvents keeps the window responsive while waiting. For example,
                ' a result that stays 997 ends the loop with lp = 101 and dwParam = 997, and the
                ' next test treats that as a failure.
                Do
                    If lp > 100 Then
                        Exit Do
                    End If
                    dwParam = CRWResultFunction(lhDev, lFunction, lWinErr)
                    System.Windows.Forms.Application.DoEvents()
                    lp = lp + 1
                Loop While dwParam <> 0
                ' Failure means a Windows error came back in lWinErr, or the last result was still
                ' 997. Any other nonzero result left after the 101 polls does not count as a
                ' failure here.
                If lWinErr <> 0 Or dwParam = 997 Then
                    MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                    If CRWGetDeviceHandle(lhDev) <= 0 Then
                        Call CRWCloseDevice(lhDev) : lhDev = 0
                    Else
                        lhDev = CRWGetDeviceHandle(lhDev)
                        Call CRWCloseDevice(lhDev) : lhDev = 0
                    End If
                    blnini = False
                    Exit Sub
                End If

            End If
            '初期化
            blnini = True

        End If

        ' The test ends by closing the device and clearing blnini, so the device is not left open.
        ' The success message appears only after every earlier step has passed.
        If CRWGetDeviceHandle(lhDev) <= 0 Then
            Call CRWCloseDevice(lhDev) : lhDev = 0
        Else
            lhDev = CRWGetDeviceHandle(lhDev)
            Call CRWCloseDevice(lhDev) : lhDev = 0
        End If
        blnini = False
        MsgBox("ポイントカードの接続が確認できました。", MsgBoxStyle.Information, "情報")
		Exit Sub
    End Sub

    ''' <summary>
    ''' Reads the device's current DCB, overwrites baud rate, parity, data bits and stop bits with
    ''' the stored settings, and writes the DCB back. Returns True only when both DLL calls succeed.
    ''' A runtime error, such as CByte failing on a non-numeric setting, jumps to E_Rtn, and the
    ''' function keeps its False result.
    ''' </summary>
    Private Shared Function ポート設定() As Boolean
		Dim Parity As Byte
		Dim DCB As CRW_DCB
		Dim ByteSize As Byte
		Dim StopBits As Byte

        ポート設定 = False

        On Error GoTo E_Rtn

        ' These two DCB calls report success with a nonzero value; the empty Then branch simply
        ' continues. This is the opposite of the command calls, where 0 means success.
        If CRWGetCommDCBState(lhDev, DCB) <> 0 Then
        Else
			MsgBox("ポイントカードのデバイスが不正か、設定を取得できません。", MsgBoxStyle.Critical, "ｴﾗｰ")
			Exit Function
		End If

        ' Maps the Japanese setting text to Windows parity codes: "なし" (none) gives 0, "奇数" (odd)
        ' gives 1 and "偶数" (even) gives 2. Any other text leaves Parity at its default of 0.
        Select Case PARTY

            Case "なし"
                Parity = 0
            Case "偶数"
                Parity = 2
            Case "奇数"
                Parity = 1

        End Select

        'データビット
        ByteSize = CByte(DATABIT)

        'ストップビット
        StopBits = CByte(STOPBIT)

        ' StopBits is stored as given. Per the structure's own comment, 0, 1 and 2 stand for 1,
        ' 1.5 and 2 stop bits, so STOPBIT "0" means one stop bit. CByte rejects values above 255
        ' or non-numeric text through E_Rtn.
        DCB.BaudRate = BAUDLATE
        DCB.Parity = Parity
        DCB.BYTESIZE = ByteSize
        DCB.StopBits = StopBits

        ' Writes back the same structure that was read, so every field not set above keeps the
        ' device's current value.
        If CRWSetCommDCBState(lhDev, DCB) <> 0 Then
        Else
			MsgBox("ポイントカードのデバイスが不正か、設定を取得できません。", MsgBoxStyle.Critical, "ｴﾗｰ")
			Exit Function
		End If
		ポート設定 = True
		Exit Function

' Shows the runtime error tagged with the procedure name; the return value is still the False set
' at the start.
E_Rtn:
        MsgBox(Err.Number & ":" & Err.Description + vbCrLf + "[ポート設定]", MsgBoxStyle.Critical + vbOKOnly, "ｴﾗｰ")
		Exit Function
    End Function

    ''' <summary>
    ''' Waits for a card and polls until the result is 0, closing the function handle on every exit.
    ''' Returns False when CRWWaitForCard itself fails. A result of 6 shows a retry message and ends
    ''' the wait with False.
    ''' </summary>
    Private Shared Function コマンド_カード待ち() As Boolean
		Dim dwParam As Integer
		Dim lFunction As Integer
		Dim lWinErr As Integer
		Dim dwRet As Integer

        コマンド_カード待ち = False

        On Error GoTo E_Rtn

        ' CRWWaitForCard signals success with 0. Unlike the initial poll, this loop has no count
        ' limit: it keeps polling, pumping messages twice per pass, until the result is 0 or 6.
        If CRWWaitForCard(lhDev, dwRet, lFunction) = 0 Then
            Do
                dwParam = CRWResultFunction(lhDev, lFunction, lWinErr)
                System.Windows.Forms.Application.DoEvents()
                System.Windows.Forms.Application.DoEvents()
                If dwParam = 6 Then
                    コマンド_カード待ち = False
                    MsgBox("再度処理をしてください。", MsgBoxStyle.Critical, "ｴﾗｰ")
                    GoTo E_Rtn
                End If
            Loop While dwParam <> 0
            コマンド_カード待ち = True
        End If

E_Rtn:
        ' Turns error handling off before the cleanup. Without this, an error inside the close
        ' call would jump back to this same label and repeat the cleanup.
        On Error GoTo 0

        If lFunction <> 0 And lhDev <> 0 Then
            Call CRWCloseFunction(lhDev, lFunction)
        End If

        Exit Function
    End Function

	''' <summary>
	''' Issues a card: it checks the start date, asks for confirmation, opens and configures the
	''' device, initializes it, waits for a card, prints, ejects and closes. It takes (sender, e) so
	''' it can be wired as an event handler, and it passes both on to PrintCard.
	''' </summary>
	Public Shared Sub WritePointCard(ByVal sender As Object, ByVal e As WritePointCardEventArgs)
		Dim iSts As Short
		Dim dwParam As Integer
		Dim dwMode As Integer
		Dim lFunction As Integer
		Dim lWinErr As Integer
		Dim dwRet As Integer
        Dim lp As Long

        On Error GoTo E_Rtn

        ' Compares only the date parts, so issuing on StartDate itself is allowed. A StartDate of
        ' tomorrow is refused before any device access.
        If Now.Date < e.StartDate.Date Then
            MessageBox.Show("ポイントカード開始日以前の発行はできません。")
            Exit Sub
        End If

        ' Answering No returns before anything is opened, so no cleanup is needed.
        If MessageBox.Show("ポイントカードを印字します。よろしいですか？", "カード印字", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.No Then
            Exit Sub
        End If

        '動作確認
        If USEDEVICE = "0" Then
            'アドレス番号
            If CRWOpenDevice(DEVICE) = -1 Then
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                Exit Sub
            Else
                ' Uses the same handle lookup as the connection test. A zero result keeps the
                ' handle value lhDev already had.
                If CRWGetDeviceHandle(lhDev) <> 0 Then
                    lhDev = CRWGetDeviceHandle(lhDev)
                Else
                End If
            End If
        Else
            'シリアル番号
            If CRWOpenDevice(SERIAL_NO) = -1 Then
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                Exit Sub
            Else
                If CRWGetDeviceHandle(lhDev) <> 0 Then
                    lhDev = CRWGetDeviceHandle(lhDev)
                Else
                End If
            End If
        End If

        ' From here on, failures go to Device_Close, because the device is now open and must be
        ' closed.
        If USEDEVICE = "0" Then
            'ポート設定
            If Not ポート設定() Then GoTo Device_Close
        End If

        ' As in the connection test, a refused CRWInitial, a Windows error or a result still 997
        ' after 101 polls closes the device.
        If blnini = False Then
            'カード処理開始
            dwMode = 0
            ' lp is a fresh local starting at 0, so the poll limit below matches the connection
            ' test.
            iSts = CRWInitial(lhDev, dwRet, lFunction, dwMode)
            If iSts <> 0 Then
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                GoTo Device_Close
            Else
                Do
                    If lp > 100 Then Exit Do
                    dwParam = CRWResultFunction(lhDev, lFunction, lWinErr)
                    System.Windows.Forms.Application.DoEvents()
                    lp = lp + 1
                Loop While dwParam
                If lWinErr <> 0 Or dwParam = 997 Then
                    MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                    GoTo Device_Close
                End If
            End If
            '初期化
            blnini = True

        End If

        'カード待ち
        If Not コマンド_カード待ち() Then GoTo Device_Close

        ' PrintCard handles its own errors and reports nothing back. The eject below therefore
        ' runs whether printing succeeded, failed or was declined by the user.
        PrintCard(sender, e)

        ' The eject's function handle replaces lFunction. A nonzero status skips the polling and
        ' falls through to the close. The poll loop has no count limit; only a 0 result ends it.
        iSts = CRWCardOut(lhDev, dwRet, lFunction, 1)
        If iSts <> 0 Then
        Else
            Do
                dwParam = CRWResultFunction(lhDev, lFunction, lWinErr)
                System.Windows.Forms.Application.DoEvents()
            Loop While dwParam
        End If

' Reached by falling through after the eject as well as through GoTo. It closes the device, zeroes
' lhDev and clears blnini, so the next issue starts from a fresh open and initial command.
Device_Close:
        If CRWGetDeviceHandle(lhDev) > 0 Then
            lhDev = CRWGetDeviceHandle(lhDev)
            Call CRWCloseDevice(lhDev) : lhDev = 0
        Else
            Call CRWCloseDevice(lhDev) : lhDev = 0
        End If
        blnini = False
        Exit Sub

' Handles runtime errors anywhere in the routine. The device is closed only when lhDev is nonzero,
' and blnini is cleared either way.
E_Rtn:
	MsgBox(Err.Number & ":" & Err.Description + vbCrLf + "[cmdPoint_Click]", MsgBoxStyle.Critical + vbOKOnly, "ｴﾗｰ")
        If lhDev <> 0 Then Call CRWCloseDevice(lhDev) : lhDev = 0
        blnini = False
		Exit Sub
	End Sub

	''' <summary>
	''' Writes the patient ID to the stripe, then erases and prints the card face. It changes
	''' e.PatientName in place (kana substitution, escape prefix, "様" suffix), so the caller sees
	''' the altered value afterwards. Every failure or "No" answer jumps to E_Rtn, which shows a runtime
	''' error and closes the function handle, so no error reaches the caller.
	''' </summary>
	Private Shared Sub PrintCard(ByVal sender As Object, ByVal e As WritePointCardEventArgs)
        Dim lISO1 As Integer
        Dim lISO2 As Integer
		Dim lISO3 As Integer
        Dim rowPosition As Integer
        Dim lJIS2 As Integer
        ' Receives the stripe data copied out by CRWGetMSData; its 4097 bytes (indices 0 to 4096)
        ' also set the upper clamp for lDataSize.
        Dim chrData(4096) As Byte
		' Indices 1 to 3 hold the converted Message1 to Message3; index 0 is not used. Each starts
		' as Nothing, and + with Nothing yields just the added text.
		Dim sData(3) As String
		Dim lDataSize As Integer
		Dim iSts As Integer
		Dim tmpPatientName As String
		Dim lp As Short
		Dim strCardPatientNo As String = ""
		Dim flag_long As Boolean
		Dim tmp_kanaName As String
		Dim tmpKana As String
		Dim flag_other As Integer
		Dim dwprogress As Integer
		Dim lFunction As Integer
		Dim lWinErr As Integer
		Dim tmpText As String

        On Error GoTo E_Rtn


        '磁気データ読込
        iSts = CRWReadMSData(lhDev, dwprogress, lFunction, 10, 0)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If

        'PATIENT_IDが異なれば新規カード発行
        Dim asciiEnc As New System.Text.ASCIIEncoding
        ' The buffer is pinned so the garbage collector can't move it while the DLL writes to its
        ' address. That address is passed as a 32-bit Integer, as the CRWGetMSData declaration
        ' requires. The pin is released right after the call returns.
        Dim gch As GCHandle = GCHandle.Alloc(chrData, GCHandleType.Pinned)
        Dim intAddr As Integer = gch.AddrOfPinnedObject.ToInt32

        iSts = CRWGetMSData(lhDev, dwprogress, lFunction, 10, lDataSize, intAddr)
        gch.Free()
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        ' Keeps the decode range inside the buffer. For example, a returned size of -3 becomes 0
        ' (an empty string), and 5000 becomes 4097.
        If lDataSize < 0 Then
            lDataSize = 0
        ElseIf lDataSize > chrData.Length Then
            lDataSize = chrData.Length
        End If
        ' Decodes as ASCII and compares the result with the patient's ID text. A blank stripe
        ' counts as a match, so a new card is written without asking. A stripe holding "12345" for
        ' PatientID 12346 sets flag_other and triggers the overwrite question.
        strCardPatientNo = asciiEnc.GetString(chrData, 0, lDataSize)
        If strCardPatientNo <> "" Then
            If strCardPatientNo <> e.PatientID.ToString Then
                flag_other = 1
            Else
                flag_other = 0
            End If
        Else
            flag_other = 0
        End If


        If flag_other <> 0 Then
            ' No jumps to E_Rtn with no runtime error pending, so nothing is shown there; only the
            ' function handle is closed. The card has only been read at this point.
            If MessageBox.Show("カードが違います。上書きしてもよろしいですか？", "確認", System.Windows.Forms.MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.No Then GoTo E_Rtn
        End If

        tmp_kanaName = String.Empty
        ' The kana is trimmed, widened and has full-width spaces turned into ASCII spaces.
        ' Anything over 10 characters keeps its first 10 and sets flag_long: 12 characters become
        ' 10, with the warning later.
        If e.WriteKanaName Then
            'フリガナあるか確認
            tmp_kanaName = StrConv(e.KanaName.Trim(), VbStrConv.Wide).Replace("　", " ")
            If Len(tmp_kanaName) > 10 Then
                flag_long = True
                tmp_kanaName = Mid(tmp_kanaName, 1, 10)
            End If
        End If

        '漢字を使用不能な文字を除く
        tmpPatientName = e.PatientName.Trim()
        ' A nonzero count from SearchedChar means the name holds characters outside the accepted
        ' set. The name is then rebuilt from the kana, one character at a time through fn_GetChr.
        ' The separate kana row is blanked and flag_long reset, so only the rebuilt name's length
        ' decides the warning.
        If SearchedChar(tmpPatientName) <> 0 Then
            '使用不能文字があった場合は、フリガナに差し替え
            e.PatientName = String.Empty
            tmpKana = StrConv(e.KanaName, VbStrConv.Wide)
            For lp = 1 To Len(tmpKana)
                e.PatientName = e.PatientName & fn_GetChr(Mid(tmpKana, lp, 1))
            Next

            tmp_kanaName = String.Empty
            flag_long = False

        End If

        'フリガナに差し替えた場合に、10文字を超える場合は、文字サイズを変更
        e.PatientName = StrConv(e.PatientName, VbStrConv.Wide).Trim.Replace("　", " ")
        ' The length is measured after widening and trimming. A 12-character name keeps its first
        ' 10 characters and sets flag_long; an 8-character name is kept whole.
        If Len(e.PatientName.Trim()) > 10 Then
            e.PatientName = Mid(e.PatientName, 1, 10)
            ' Longer names get the prefix Chr(27) & "e10", names of 10 characters or fewer "e20".
            ' Truncation to 10 characters happens before the prefix is added, so the prefix is
            ' never cut.
            e.PatientName = Chr(27) & "e10" & e.PatientName
            flag_long = True
        Else
            e.PatientName = Chr(27) & "e20" & e.PatientName
        End If

        '漢字（フリガナ）が10文字を超える場合はメッセージ
        If flag_long Then
            ' The question mentions the kana only when WriteKanaName is set. Declining leaves the
            ' card unchanged, since nothing has been written yet.
            If MessageBox.Show("患者名" & IIf(e.WriteKanaName = True, "またはフリガナ", "") & "が長いため、全て印字することができません。" & vbCrLf & "このまま印字してもよろしいですか？", "確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.No Then
                GoTo E_Rtn
            End If
        End If

        '磁気データセット
        iSts = CRWSetMSData(lhDev, dwprogress, lFunction, 1, Len(e.PatientID.ToString), e.PatientID.ToString)
        ' The patient ID text and its character count go to the DLL with track argument 1. The
        ' steps that follow write the data, run a verify pass and fetch the per-track verify
        ' results. Each step must succeed before the next runs.
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        '磁気データ書込
        iSts = CRWWriteMSData(lhDev, dwprogress, lFunction, 1)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        iSts = CRWMSDataVerify(lhDev, dwprogress, lFunction, 5)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        iSts = CRWMSResultVerify(lhDev, dwprogress, lFunction, lISO1, lISO2, lISO3, lJIS2)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        ' Only the lISO1 result decides success; the other verify outputs are not checked. A
        ' nonzero value stops before the print face is erased.
        If lISO1 <> 0 Then
            MsgBox("磁気データを書き込めません。再度処理をしてください。", MsgBoxStyle.Critical, "ｴﾗｰ")
            GoTo E_Rtn
        End If

        ' The old print is erased and the print buffer cleared before any CRWPrintData call, so
        ' the row set starts empty. CRWPrint at the end is the last device step.
        iSts = CRWErasePrint(lhDev, dwprogress, lFunction)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If

        iSts = CRWPrintBufferClear(lhDev, dwprogress, lFunction)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If

        ' rowPosition is the Y position of the next row. With MedicalNo2, MedicalNo3 and kana all
        ' present, the numbers print at 0, 30 and 60, kana at 90 and the name at 120. The visit
        ' date follows at 180, the next-visit title at 215, the next date and time at 250, and
        ' Message1 at 285.
        rowPosition = 0
        'カルテNoが右寄せ表示になっている
        iSts = CRWPrintData(lhDev, dwprogress, lFunction, 0, rowPosition, 1, "カルテNo")
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If

        '右寄せ表示の換わりに、スペースを入れる
        tmpText = Space(10) + e.MedicalNo.Trim()
        ' Right-aligns the number in 10 Shift_JIS bytes: 10 spaces are added in front, and only
        ' the last 10 bytes are kept. "123" gives 13 bytes and prints as 7 spaces then "123".
        ' Because of the padding the byte count is never below 10, so the cut always happens.
        Dim enc As Encoding = Encoding.GetEncoding("Shift_JIS")
        Dim src As Byte() = enc.GetBytes(tmpText)
        If src.Length >= 10 Then
            tmpText = enc.GetString(src, src.Length - 10, 10)
        End If

        iSts = CRWPrintData(lhDev, dwprogress, lFunction, 140, rowPosition, 1, tmpText)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        rowPosition = rowPosition + 30

        '２つめのID
        If e.MedicalNo2 <> String.Empty Then
            ' Same right alignment, but counted in characters with Mid. "A12" pads to 13
            ' characters, Mid starts at position 4, and 7 spaces plus "A12" remain. An empty or
            ' Nothing value skips the row and its 30-unit advance.
            tmpText = Mid((Space(10) & e.MedicalNo2.Trim()), (Len(Space(10) & e.MedicalNo2.Trim()) - 10) + 1, 10)
            iSts = CRWPrintData(lhDev, dwprogress, lFunction, 140, rowPosition, 1, tmpText)
            If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
                GoTo E_Rtn
            End If
            rowPosition = rowPosition + 30
        End If

        '３つめのID
        If e.MedicalNo3 <> String.Empty Then
            tmpText = Mid((Space(10) & e.MedicalNo3.Trim()), (Len(Space(10) & e.MedicalNo3.Trim()) - 10) + 1, 10)
            iSts = CRWPrintData(lhDev, dwprogress, lFunction, 140, rowPosition, 1, tmpText)
            If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
                GoTo E_Rtn
            End If
            rowPosition = rowPosition + 30
        End If


        If e.WriteKanaName Then
            ' Prints the kana prepared earlier; the row is empty when the name was rebuilt from
            ' kana.
            iSts = CRWPrintData(lhDev, dwprogress, lFunction, 0, rowPosition, 1, tmp_kanaName)
            If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
                GoTo E_Rtn
            End If
            rowPosition = rowPosition + 30
        End If


        ' The suffix uses the same Chr(27) & "e.." form as the prefix added to the name, followed
        ' by 様. It is appended to e.PatientName itself before printing.
        Dim tmpSama As String = Chr(27) & "e00様"
        e.PatientName = e.PatientName & tmpSama
        iSts = CRWPrintData(lhDev, dwprogress, lFunction, 0, rowPosition, 1, e.PatientName.Trim())
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        rowPosition = rowPosition + 60


        '来院日 有り　印字
        If e.VisitedDate <> DateTime.MinValue Then
            tmpText = "来院日　  " & Format(e.VisitedDate, "yyyy/MM/dd")
        Else
            tmpText = "来院日　"
        End If

        '来院日
        iSts = CRWPrintData(lhDev, dwprogress, lFunction, 0, rowPosition, 1, tmpText)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        rowPosition = rowPosition + 35

        Dim strNextDate As String
        Dim strNextTime As String
        ' Date and time both come from NextVisitDate: a value at 14:30 prints its date at x 40 and
        ' "14:30" at x 210 on the same row. MinValue prints two empty strings.
        If e.NextVisitDate <> DateTime.MinValue Then
            strNextDate = e.NextVisitDate.Date.ToString("yyyy/MM/dd")
            strNextTime = e.NextVisitDate.ToString("HH:mm")
        Else
            strNextDate = String.Empty
            strNextTime = String.Empty
        End If

        ' The next-visit title is printed even when there is no next date.
        iSts = CRWPrintData(lhDev, dwprogress, lFunction, 0, rowPosition, 1, e.NextVisitTitle)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        rowPosition = rowPosition + 35

        iSts = CRWPrintData(lhDev, dwprogress, lFunction, 40, rowPosition, 1, strNextDate)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        iSts = CRWPrintData(lhDev, dwprogress, lFunction, 210, rowPosition, 1, strNextTime)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        rowPosition = rowPosition + 35

        '文字コード変換 (ｶﾞ のように濁点・半濁点の付く文字は二文字で一つのコード)
        For lp = 1 To Len(e.Message1)
            ' Tries two characters first so a kana with its voicing mark converts as one unit.
            ' When fn_GetChr changes the pair, lp is advanced past the second character; otherwise
            ' only one character is converted. For "ｶﾞｲ", the pair "ｶﾞ" becomes Chr(14) & "6^",
            ' then "ｲ" becomes Chr(14) & "2". Unmapped pairs such as "ｱｲ" fall back to one
            ' character.
            tmpText = Mid(e.Message1, lp, 2)
            If fn_GetChr(tmpText) <> tmpText Then lp = lp + 1 Else tmpText = Mid(e.Message1, lp, 1)
            sData(1) = sData(1) + fn_GetChr(tmpText)
        Next
        For lp = 1 To Len(e.Message2)
            tmpText = Mid(e.Message2, lp, 2)
            If fn_GetChr(tmpText) <> tmpText Then lp = lp + 1 Else tmpText = Mid(e.Message2, lp, 1)
            sData(2) = sData(2) + fn_GetChr(tmpText)
        Next
        For lp = 1 To Len(e.Message3)
            tmpText = Mid(e.Message3, lp, 2)
            If fn_GetChr(tmpText) <> tmpText Then lp = lp + 1 Else tmpText = Mid(e.Message3, lp, 1)
            sData(3) = sData(3) + fn_GetChr(tmpText)
        Next

        ' Message1 is always printed; the layout conditions below only limit Message2 and
        ' Message3.
        iSts = CRWPrintData(lhDev, dwprogress, lFunction, 10, rowPosition, 1, sData(1))
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If
        rowPosition = rowPosition + 30

        ' Messages 2 and 3 print only when MedicalNo2 is empty. With neither deposit nor kana,
        ' both print. With exactly one of them, only Message2 prints. With both, neither prints.
        If (e.MedicalNo2 = String.Empty) Then
            'メッセージ2にセットがある場合は預り金とメッセージ2の関係
            'メッセージ2にセットがなく、預り金と無くフリガナある場合はフリガナとメッセージ3の関係

            If Not ((e.WriteDeposit = True) AndAlso (e.WriteKanaName = True)) Then
                iSts = CRWPrintData(lhDev, dwprogress, lFunction, 10, rowPosition, 1, sData(2))
                If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
                    GoTo E_Rtn
                End If
                rowPosition = rowPosition + 30
            End If

            If Not ((e.WriteDeposit = True) OrElse (e.WriteKanaName = True)) Then
                iSts = CRWPrintData(lhDev, dwprogress, lFunction, 10, rowPosition, 1, sData(3))
                If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
                    GoTo E_Rtn
                End If
                rowPosition = rowPosition + 30
            End If

        End If

        '印字処理
        iSts = CRWPrint(lhDev, dwprogress, lFunction, 7)
        If Not Print_CRWResultFunction(iSts, lhDev, lFunction, lWinErr) Then
            GoTo E_Rtn
        End If

' Reached on success too, so the function handle is closed on every path out of PrintCard. A
' runtime error that jumped here is shown first.
E_Rtn:
        If Err.Number <> 0 Then MsgBox(Err.Number & ":" & Err.Description + vbCrLf + "[PrintCard]", MsgBoxStyle.Critical + vbOKOnly, "ｴﾗｰ")
		On Error GoTo 0
		If lFunction <> 0 And lhDev <> 0 Then
			Call CRWCloseFunction(lhDev, lFunction)
		End If
		Exit Sub

    End Sub

    ''' <summary>
    ''' Shared check after each print-stage command. A nonzero status shows a message and returns
    ''' False without polling. Otherwise it polls the given function handle until the result is 0,
    ''' then returns True. The lhDev parameter shadows the shared field, so the handle passed in is
    ''' the one polled.
    ''' </summary>
    Private Shared Function Print_CRWResultFunction(ByVal iSts As Integer, ByVal lhDev As Integer, ByVal lFunction As Integer, ByRef lWinErr As Integer) As Boolean
        Dim dwParam As Integer

        On Error GoTo E_Rtn

        Print_CRWResultFunction = False
        If iSts <> 0 Then
            MsgBox("印字できません。再度処理をしてください。", MsgBoxStyle.Critical, "ｴﾗｰ")
            Exit Function
        End If

        Do
            dwParam = CRWResultFunction(lhDev, lFunction, lWinErr)
            System.Windows.Forms.Application.DoEvents()
        Loop While dwParam
        Print_CRWResultFunction = True
        Exit Function

E_Rtn:
        MsgBox(Err.Number & ":" & Err.Description + vbCrLf + "[Print_CRWResultFunction]", MsgBoxStyle.Critical + vbOKOnly, "")
        Exit Function

    End Function

    ''' <summary>
    ''' Converts one half-width katakana, or a katakana followed by its voicing mark, to the
    ''' device's code string. Text that is not in the table comes back unchanged. Callers pass one
    ''' or two characters and compare the result with the input to learn whether a mapping happened.
    ''' For example, "ｶﾞ" gives Chr(14) &amp; "6^", while "A" gives "A".
    ''' </summary>
    Private Shared Function fn_GetChr(ByRef p_Str As String) As String
        Dim blnKana As Boolean
        Dim chgStr As String = p_Str
    
        On Error GoTo E_Rtn

        'カナ文字から CR-3000 内部コードへの変換
        blnKana = True

        Select Case p_Str
            Case "ｱ"
                chgStr = "1"
            Case "ｧ"
                chgStr = "'"
            Case "ｲ"
                chgStr = "2"
            Case "ｨ"
                chgStr = "("
            Case "ｳ"
                chgStr = "3"
            Case "ｩ"
                chgStr = ")"
            Case "ｴ"
                chgStr = "4"
            Case "ｪ"
                chgStr = "*"
            Case "ｵ"
                chgStr = "5"
            Case "ｫ"
                chgStr = "+"
            Case "ｶ"
                chgStr = "6"
            Case "ｶﾞ"
                chgStr = "6^"
            Case "ｷ"
                chgStr = "7"
            Case "ｷﾞ"
                chgStr = "7^"
            Case "ｸ"
                chgStr = "8"
            Case "ｸﾞ"
                chgStr = "8^"
            Case "ｹ"
                chgStr = "9"
            Case "ｹﾞ"
                chgStr = "9^"
            Case "ｺ"
                chgStr = ":"
            Case "ｺﾞ"
                chgStr = ":^"
            Case "ｻ"
                chgStr = ";"
            Case "ｻﾞ"
                chgStr = ";^"
            Case "ｼ"
                chgStr = "<"
            Case "ｼﾞ"
                chgStr = "<^"
            Case "ｽ"
                chgStr = "="
            Case "ｽﾞ"
                chgStr = "=^"
            Case "ｾ"
                chgStr = ">"
            Case "ｾﾞ"
                chgStr = ">^"
            Case "ｿ"
                chgStr = "?"
            Case "ｿﾞ"
                chgStr = "?^"
            Case "ﾀ"
                chgStr = "@"
            Case "ﾀﾞ"
                chgStr = "@^"
            Case "ﾁ"
                chgStr = "A"
            Case "ﾁﾞ"
                chgStr = "A^"
            Case "ﾂ"
                chgStr = "B"
            Case "ﾂﾞ"
                chgStr = "B^"
            Case "ｯ"
                chgStr = "/"
            Case "ﾃ"
                chgStr = "C"
            Case "ﾃﾞ"
                chgStr = "C^"
            Case "ﾄ"
                chgStr = "D"
            Case "ﾄﾞ"
                chgStr = "D^"
            Case "ﾅ"
                chgStr = "E"
            Case "ﾆ"
                chgStr = "F"
            Case "ﾇ"
                chgStr = "G"
            Case "ﾈ"
                chgStr = "H"
            Case "ﾉ"
                chgStr = "I"
            Case "ﾊ"
                chgStr = "J"
            Case "ﾊﾞ"
                chgStr = "J^"
            Case "ﾊﾟ"
                chgStr = "J_"
            Case "ﾋ"
                chgStr = "K"
            Case "ﾋﾞ"
                chgStr = "K^"
            Case "ﾋﾟ"
                chgStr = "K_"
            Case "ﾌ"
                chgStr = "L"
            Case "ﾌﾞ"
                chgStr = "L^"
            Case "ﾌﾟ"
                chgStr = "L_"
            Case "ﾍ"
                chgStr = "M"
            Case "ﾍﾞ"
                chgStr = "M^"
            Case "ﾍﾟ"
                chgStr = "M_"
            Case "ﾎ"
                chgStr = "N"
            Case "ﾎﾞ"
                chgStr = "N^"
            Case "ﾎﾟ"
                chgStr = "N_"
            Case "ﾏ"
                chgStr = "O"
            Case "ﾐ"
                chgStr = "P"
            Case "ﾑ"
                chgStr = "Q"
            Case "ﾒ"
                chgStr = "R"
            Case "ﾓ"
                chgStr = "S"
            Case "ﾔ"
                chgStr = "T"
            Case "ｬ"
                chgStr = ","
            Case "ﾕ"
                chgStr = "U"
            Case "ｭ"
                chgStr = "-"
            Case "ﾖ"
                chgStr = "V"
            Case "ｮ"
                chgStr = "."
            Case "ﾗ"
                chgStr = "W"
            Case "ﾘ"
                chgStr = "X"
            Case "ﾙ"
                chgStr = "Y"
            Case "ﾚ"
                chgStr = "Z"
            Case "ﾛ"
                chgStr = "["
            Case "ﾜ"
                chgStr = "\"
            Case "ｦ"
                chgStr = "&"
            Case "ﾝ"
                chgStr = "]"
            Case "ｰ"
                chgStr = "0"
            Case Else
                blnKana = False
        End Select

        If blnKana = True Then
            ' Mapped results carry a Chr(14) prefix. That makes them always differ from the input,
            ' and the two-character lookahead in PrintCard depends on this.
            Return Chr(14) & chgStr
        End If

        Return chgStr

' On a runtime error the message is shown and the input comes back unchanged, which the caller
' reads as "not mapped".
E_Rtn:
        MsgBox(Err.Number & ":" & Err.Description + vbCrLf + "[fn_GetChr]", MsgBoxStyle.Critical + vbOKOnly, "")
        Return chgStr
    End Function

    ''' <summary>
    ''' Counts the characters that fail the checks below; 0 means every character passed, and
    ''' PrintCard switches to kana on any nonzero count. Full-width spaces are removed first. A
    ''' character passes when its Asc value falls in one of the listed ranges, or when it is not two
    ''' bytes in Shift_JIS. Two-byte characters outside those ranges pass only when their Shift_JIS
    ''' bytes fit the rules below.
    ''' </summary>
    Public Shared Function SearchedChar(ByRef sBuff As String) As Short
        Dim SearchCount As Integer = 0
        Dim i As Integer = 0
        Dim Asc_code As Integer = 0
        Dim Bytedata As Byte() = Nothing
        Dim tmpBuff As String = ""
        Dim Moji As String = ""

        SearchedChar = 0

        tmpBuff = sBuff
        tmpBuff = Replace(tmpBuff, "　", "")
        For i = 1 To Len(tmpBuff)

            Moji = Mid(tmpBuff, i, 1)

            Asc_code = Asc(Moji)

            If Asc(Mid(tmpBuff, i, 1)) >= -32097 And Asc(Mid(tmpBuff, i, 1)) <= -32015 Then
            ElseIf Asc(Mid(tmpBuff, i, 1)) >= -31935 And Asc(Mid(tmpBuff, i, 1)) <= -31853 Then
            ElseIf Asc(Mid(tmpBuff, i, 1)) >= -32177 And Asc(Mid(tmpBuff, i, 1)) <= -32168 Then
            ElseIf Asc(Mid(tmpBuff, i, 1)) >= -32160 And Asc(Mid(tmpBuff, i, 1)) <= -32135 Then
            ElseIf Asc(Mid(tmpBuff, i, 1)) >= -32440 And Asc(Mid(tmpBuff, i, 1)) <= -32364 Then
            ElseIf Asc(Mid(tmpBuff, i, 1)) = -31850 Then
            ElseIf Encoding.GetEncoding("Shift_JIS").GetByteCount(Chr(Asc_code)) = 2 Then
                Bytedata = Encoding.GetEncoding("Shift_JIS").GetBytes(Moji)
                ' Two-byte characters pass on their lead byte: 136 to 151, 152 to 233, or 234 with
                ' a second byte of at most 164. For example, a lead byte of 150 passes, while a
                ' lead byte of 235 is counted.
                If Bytedata(0) >= 136 And Bytedata(0) < 152 Then
                    '第一水準漢字
                ElseIf Bytedata(0) = 152 And Bytedata(1) <= 114 Then
                    '第一水準漢字
                ElseIf Bytedata(0) >= 152 And Bytedata(0) < 234 Then
                    '第二水準漢字
                ElseIf Bytedata(0) = 234 And Bytedata(1) <= 164 Then
                    '第二水準漢字
                Else

                    SearchCount = SearchCount + 1

                End If
            End If

        Next
        SearchedChar = SearchCount
        Exit Function

    End Function


#Region "カード関連の関数定義"
    Public Declare Function CRWResultFunction Lib "PosCrw.dll" Alias "_CRWResultFunction@12" (ByVal hDev As Integer, ByVal hFunction As Integer, ByRef lpdwWinErr As Integer) As Integer
    Public Declare Function CRWCountOpen Lib "PosCrw.dll" Alias "_CRWCountOpen@0" () As Integer
    Public Declare Function CRWOpenDevice Lib "PosCrw.dll" Alias "_CRWOpenDevice@4" (ByVal lpszDevice As String) As Integer
    Public Declare Function CRWCloseDevice Lib "PosCrw.dll" Alias "_CRWCloseDevice@4" (ByVal hDev As Integer) As Integer
    Public Declare Function CRWGetDeviceName Lib "PosCrw.dll" Alias "_CRWGetDeviceName@12" (ByVal hDev As Integer, ByRef lpszDevice As String, ByRef lpdwSize As Integer) As Integer
    Public Declare Function CRWGetDeviceHandle Lib "PosCrw.dll" Alias "_CRWGetDeviceHandle@4" (ByVal dwNumber As Integer) As Integer
    Public Declare Function CRWGetCommDCBState Lib "PosCrw.dll" Alias "_CRWGetCommDCBState@8" (ByVal hDev As Integer, ByRef lpDCB As CRW_DCB) As Integer
    Public Declare Function CRWSetCommDCBState Lib "PosCrw.dll" Alias "_CRWSetCommDCBState@8" (ByVal hDev As Integer, ByRef lpDCB As CRW_DCB) As Integer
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
    ''' The text is marshaled as an ANSI string, so the escape prefixes and converted kana built in
    ''' PrintCard reach the device byte for byte.
    ''' </summary>
    Public Declare Function CRWPrintData Lib "PosCrw.dll" Alias "_CRWPrintData@28" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwPosX As Integer, ByVal dwPosY As Integer, ByVal dwStyle As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpszString As String) As Integer
    Public Declare Function CRWPrint Lib "PosCrw.dll" Alias "_CRWPrint@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer) As Integer
    Public Declare Function CRWPrintDataSeq Lib "PosCrw.dll" Alias "_CRWPrintDataSeq@28" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwPosX As Integer, ByVal dwPosY As Integer, ByVal dwStyle As Integer, ByRef lpszString As String) As Integer
    Public Declare Function CRWPrintSeq Lib "PosCrw.dll" Alias "_CRWPrintSeq@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer, ByRef lpdwMove As Integer) As Integer
    Public Declare Function CRWReadMSData Lib "PosCrw.dll" Alias "_CRWReadMSData@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef dwTrack As Integer, ByRef dwMove As Integer) As Integer
    Public Declare Function CRWErasePrint Lib "PosCrw.dll" Alias "_CRWErasePrint@12" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer) As Integer
    Public Declare Function CRWMSDataVerify Lib "PosCrw.dll" Alias "_CRWMSDataVerify@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer) As Integer
    Public Declare Function CRWMSResultVerify Lib "PosCrw.dll" Alias "_CRWMSResultVerify@28" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwISO1 As Integer, ByRef lpdwISO2 As Integer, ByRef lpdwISO3 As Integer, ByRef lpdwJIS2 As Integer) As Integer
    Public Declare Function CRWRegWGaiji Lib "PosCrw.dll" Alias "_CRWRegWGaiji@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwDot As Integer, ByVal dwRegNo As Integer, ByRef lpChrData As Byte) As Integer
    Public Declare Function CRWRegSGaiji Lib "PosCrw.dll" Alias "_CRWRegSGaiji@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwDot As Integer, ByVal dwRegNo As Integer, ByRef lpChrData As Byte) As Integer
    Public Declare Function CRWSetMSData Lib "PosCrw.dll" Alias "_CRWSetMSData@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwTrack As Integer, ByVal dwDataSize As Integer, ByVal lpbdata As String) As Integer
    Public Declare Function CRWWriteMSData Lib "PosCrw.dll" Alias "_CRWWriteMSData@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer) As Integer
    Public Declare Function CRWWriteMSSeq Lib "PosCrw.dll" Alias "_CRWWriteMSSeq@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer, ByRef lpdwMove As Integer) As Integer
    ''' <summary>
    ''' The data buffer is passed as a 32-bit address rather than an array, so the caller must pin
    ''' the buffer for the length of the call.
    ''' </summary>
    Public Declare Function CRWGetMSData Lib "PosCrw.dll" Alias "_CRWGetMSData@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef dwTrack As Integer, ByRef dwDataSize As Integer, ByVal lpbdata As Integer) As Integer
    Public Declare Function CRWCloseFunction Lib "PosCrw.dll" Alias "_CRWCloseFunction@8" (ByVal hDev As Integer, ByVal hFunction As Integer) As Integer
    Public Declare Function CRWReadMSSeq Lib "PosCrw.dll" Alias "_CRWReadMSSeq@32" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef dwTrack As Integer, ByRef lpdwResultVerify As Integer, ByRef dwMove As Integer, ByRef dwDataSize As Integer, ByVal lpbdata As Integer) As Integer
    Public Declare Function CRWDLLVersion Lib "PosCrw.dll" Alias "_CRWDLLVersion@0" () As Integer
    Public Declare Function CRWPrintDotImage Lib "PosCrw.dll" Alias "_CRWPrintDotImage@32" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwPosX As Integer, ByVal dwPosY As Integer, ByVal dwWidth As Integer, ByVal dwSize As Integer, ByRef lpChrData As Byte) As Integer

	''' <summary>
	''' Passed by reference to the DLL, which reads and writes it by layout. The field order and
	''' types must stay as they are, and only BaudRate, Parity, BYTESIZE and StopBits are changed
	''' here after a read.
	''' </summary>
	Public Structure CRW_DCB
		Public DCBlength As Integer ' sizeof(DCB) 
		Public BaudRate As Integer ' current baud rate 
		Public fBitFields As Integer ' フラグフィールド．以下の値を組み合わせて構成します．
		'                     dwFlags
		'                     fBinary          : 1  バイナリモード
		'                     fParity          : 1  パリティーチェック
		'                     fOutxCtsFlow     : 1  送信制御
		'                     fOutxDsrFlow     : 1  
		'                     fDtrControl      : 1  DTR
		'                     fDsrSensitivity  : 1  
		'                     fTXContinueOnXoff: 1  
		'                     fOutX            : 1  ソフトウェアフロー制御 (TX)
		'                     fInX             : 1  ソフトウェアフロー制御 (RX)
		'                     fErrorChar       : 1  エラー文字
		'                     fNull            : 1  NULL 文字
		'                     fRtsControl      : 2  RTS 制御
		'                     UINT fAbortOnError : 1; ON if err cause abtrt
		'                     UINT fDummy2       : 17; Reserved 
		Public wReserved As Short ' ダミー
		Public XonLim As Short ' 最小 XON バッファー
		Public XoffLim As Short ' 最小 XOFF バッファー
		Public BYTESIZE As Byte ' データビット(4～8)
		Public Parity As Byte ' パリティビット
		'                     0-4=情報なし,PARITY_NONE, PARITY_ODD, PARITY_EVEN, PARITY_MARK, PARITY_SPACE 
		Public StopBits As Byte ' ストップビット
		'                     0,1,2 = 1, 1.5, 2 ビット 
		Public XonChar As Byte ' Tx & Rx XON文字
		Public XoffChar As Byte ' Tx & Rx XOFF文字
		Public ErrorChar As Byte ' Rx エラーとして置き換える文字
		Public EofChar As Byte ' Rx の最後の文字
		Public EvtChar As Byte ' イベント文字
		Public wReserved1 As Short ' 予約
	End Structure

#End Region

End Class
