' Drives a card reader-writer through PosCrw.dll, either to test the connection or to write a
' patient ID to a card's magnetic track and print points, deposit, visit dates and messages on it.
' Initialize stores the port and device settings in shared fields that the other methods read, so
' it has to run first. Both public routines open the device by DEVICE or SERIAL_NO, set the serial
' port when USEDEVICE is "0", run CRWInitial, and once the device is open they close it and reset
' lhDev and blnini before returning. Each device command hands back a function handle in its ByRef
' argument, and the code polls that handle with CRWResultFunction until it reports 0.
' WritePointCard waits for a card, calls PrintCard, and then moves the card out; PrintCard uses
' fn_GetChr and SearchedChar to prepare the text.
Option Strict Off
Option Explicit On

Public Class CardRWFreeReservationManager

    ''' <summary>
    ''' Shared device handle that every DLL call in this class uses. WritePointCard sets it before
    ''' PrintCard and コマンド_カード待ち run, because those two read it instead of taking it as a parameter.
    ''' The close paths set it back to 0.
    ''' </summary>
    Public Shared lhDev As Integer
    ''' <summary>
    ''' Set to True only after CRWInitial has succeeded. Each public routine clears it again before
    ''' it returns, so the next call always runs CRWInitial again.
    ''' </summary>
    Public Shared blnini As Boolean

    ''' <summary>
    ''' Passed ByRef to CRWGetCommDCBState and CRWSetCommDCBState, so the order and width of the
    ''' fields set the memory layout the DLL reads and writes. Changing a field type or reordering
    ''' the fields would shift every later field.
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

    '共通関数定義
    Public Declare Function CRWResultFunction Lib "PosCrw.dll" Alias "_CRWResultFunction@12" (ByVal hDev As Integer, ByVal hFunction As Integer, ByRef lpdwWinErr As Integer) As Integer
    Public Declare Function CRWCountOpen Lib "PosCrw.dll" Alias "_CRWCountOpen@0" () As Integer
    Public Declare Function CRWOpenDevice Lib "PosCrw.dll" Alias "_CRWOpenDevice@4" (ByVal lpszDevice As String) As Integer
    Public Declare Function CRWCloseDevice Lib "PosCrw.dll" Alias "_CRWCloseDevice@4" (ByVal hDev As Integer) As Integer
    Public Declare Function CRWGetDeviceName Lib "PosCrw.dll" Alias "_CRWGetDeviceName@12" (ByVal hDev As Integer, ByVal lpszDevice As String, ByRef lpdwSize As Integer) As Integer
    Public Declare Function CRWGetDeviceHandle Lib "PosCrw.dll" Alias "_CRWGetDeviceHandle@4" (ByVal dwNumber As Integer) As Integer
    Public Declare Function CRWGetCommDCBState Lib "PosCrw.dll" Alias "_CRWGetCommDCBState@8" (ByVal hDev As Integer, ByRef lpDCB As CRW_DCB) As Integer
    Public Declare Function CRWSetCommDCBState Lib "PosCrw.dll" Alias "_CRWSetCommDCBState@8" (ByVal hDev As Integer, ByRef lpDCB As CRW_DCB) As Integer

    'コモン関数定義
    Public Declare Function CRWInitial Lib "PosCrw.dll" Alias "_CRWInitial@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwMode As Integer) As Integer
    ''' <summary>
    ''' The code treats a return of 0 from these command functions as "accepted". The handle written
    ''' to lphFunction/hFunction is then passed to CRWResultFunction and polled, while lpdwRet
    ''' receives the Windows error value.
    ''' </summary>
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

    '印字系関数定義
    Public Declare Function CRWGetPrintMode Lib "PosCrw.dll" Alias "_CRWGetPrintMode@60" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwKanji As Integer, ByRef lpdwFontType As Integer, ByRef lpdwSSpace As Integer, ByRef lpdwWSpace As Integer, ByRef lpdwSpace As Integer, ByRef lpdwPrintPower As Integer, ByRef lpdwErasePower As Integer, ByRef lpdwPrintComp As Integer, ByRef lpdwPosComp As Integer, ByRef lpdwPosS As Integer, ByRef lpdwPosE As Integer, ByRef lpdwHeadWidth As Integer) As Integer
    Public Declare Function CRWSetPrintMode Lib "PosCrw.dll" Alias "_CRWSetPrintMode@56" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwKanji As Integer, ByRef lpdwFontType As Integer, ByRef lpdwSSpace As Integer, ByRef lpdwWSpace As Integer, ByRef lpdwSpace As Integer, ByRef lpdwPrintPower As Integer, ByRef lpdwErasePower As Integer, ByRef lpdwPrintComp As Integer, ByRef lpdwPosComp As Integer, ByRef lpdwPosS As Integer, ByRef lpdwPosE As Integer) As Integer
    Public Declare Function CRWPrintBufferClear Lib "PosCrw.dll" Alias "_CRWPrintBufferClear@12" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer) As Integer
    Public Declare Function CRWCardCancel Lib "PosCrw.dll" Alias "_CRWCardCancel@12" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer) As Integer
    ''' <summary>
    ''' String arguments in these Declare statements are marshalled as ANSI strings. The escape
    ''' sequences and ChrW(14) shift codes that PrintCard inserts therefore reach the DLL as single
    ''' bytes within the text.
    ''' </summary>
    Public Declare Function CRWPrintData Lib "PosCrw.dll" Alias "_CRWPrintData@28" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwPosX As Integer, ByVal dwPosY As Integer, ByVal dwStyle As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpszString As String) As Integer
    Public Declare Function CRWPrint Lib "PosCrw.dll" Alias "_CRWPrint@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer) As Integer
    Public Declare Function CRWPrintDataSeq Lib "PosCrw.dll" Alias "_CRWPrintDataSeq@28" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwPosX As Integer, ByVal dwPosY As Integer, ByVal dwStyle As Integer, ByVal lpszString As String) As Integer
    Public Declare Function CRWPrintSeq Lib "PosCrw.dll" Alias "_CRWPrintSeq@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer, ByRef lpdwMove As Integer) As Integer
    Public Declare Function CRWReadMSData Lib "PosCrw.dll" Alias "_CRWReadMSData@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef dwTrack As Integer, ByRef dwMove As Integer) As Integer
    Public Declare Function CRWErasePrint Lib "PosCrw.dll" Alias "_CRWErasePrint@12" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer) As Integer

    '磁気系関数定義
    Public Declare Function CRWMSDataVerify Lib "PosCrw.dll" Alias "_CRWMSDataVerify@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer) As Integer
    Public Declare Function CRWMSResultVerify Lib "PosCrw.dll" Alias "_CRWMSResultVerify@28" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwISO1 As Integer, ByRef lpdwISO2 As Integer, ByRef lpdwISO3 As Integer, ByRef lpdwJIS2 As Integer) As Integer
    Public Declare Function CRWRegWGaiji Lib "PosCrw.dll" Alias "_CRWRegWGaiji@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwDot As Integer, ByVal dwRegNo As Integer, ByRef lpChrData As Byte) As Integer
    Public Declare Function CRWRegSGaiji Lib "PosCrw.dll" Alias "_CRWRegSGaiji@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwDot As Integer, ByVal dwRegNo As Integer, ByRef lpChrData As Byte) As Integer

    Public Declare Function CRWSetMSData Lib "PosCrw.dll" Alias "_CRWSetMSData@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwTrack As Integer, ByVal dwDataSize As Integer, ByVal lpbdata As String) As Integer

    Public Declare Function CRWWriteMSData Lib "PosCrw.dll" Alias "_CRWWriteMSData@16" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer) As Integer
    Public Declare Function CRWWriteMSSeq Lib "PosCrw.dll" Alias "_CRWWriteMSSeq@20" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef lpdwProgress As Integer, ByRef lpdwMove As Integer) As Integer
    ''' <summary>
    ''' lpbdata is a raw buffer address carried as a 32-bit Integer. PrintCard takes it from a
    ''' pinned byte array, and the DLL writes the track data there while dwDataSize receives its
    ''' length.
    ''' </summary>
    Public Declare Function CRWGetMSData Lib "PosCrw.dll" Alias "_CRWGetMSData@24" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef dwTrack As Integer, ByRef dwDataSize As Integer, ByVal lpbdata As Integer) As Integer

    Public Declare Function CRWCloseFunction Lib "PosCrw.dll" Alias "_CRWCloseFunction@8" (ByVal hDev As Integer, ByVal hFunction As Integer) As Integer
    Public Declare Function CRWReadMSSeq Lib "PosCrw.dll" Alias "_CRWReadMSSeq@32" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByRef dwTrack As Integer, ByRef lpdwResultVerify As Integer, ByRef dwMove As Integer, ByRef dwDataSize As Integer, ByVal lpbdata As Integer) As Integer

    Public Declare Function CRWDLLVersion Lib "PosCrw.dll" Alias "_CRWDLLVersion@0" () As Integer

    Public Declare Function CRWPrintDotImage Lib "PosCrw.dll" Alias "_CRWPrintDotImage@32" (ByVal hDev As Integer, ByRef lpdwRet As Integer, ByRef lphFunction As Integer, ByVal dwPosX As Integer, ByVal dwPosY As Integer, ByVal dwWidth As Integer, ByVal dwSize As Integer, ByRef lpChrData As Byte) As Integer

    ''' <summary>
    ''' Settings stored by Initialize. They stay Nothing or 0 until Initialize runs, and both
    ''' connection routines read them through the read-only properties below.
    ''' </summary>
    Private Shared m_BAUDLATE As Integer
    Private Shared m_PARTY As String
    Private Shared m_DATABIT As String
    Private Shared m_STOPBIT As String
    Private Shared m_DEVICE As String
    Private Shared m_SERIAL_NO As String
    Private Shared m_USEDEVICE As String

    ''' <summary>
    ''' ボーレート
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property BAUDLATE() As Integer
        Get
            Return m_BAUDLATE
        End Get
    End Property

    ''' <summary>
    ''' パリティ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property PARTY() As String
        Get
            Return m_PARTY
        End Get
    End Property

    ''' <summary>
    ''' データビット
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property DATABIT() As String
        Get
            Return m_DATABIT
        End Get
    End Property

    ''' <summary>
    ''' ストップビット
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property STOPBIT() As String
        Get
            Return m_STOPBIT
        End Get
    End Property

    ''' <summary>
    ''' デバイス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property DEVICE() As String
        Get
            ' Device name passed to CRWOpenDevice when USEDEVICE is "0".
            Return m_DEVICE
        End Get
    End Property

    ''' <summary>
    ''' シリアルナンバー
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property SERIAL_NO() As String
        Get
            ' Passed to CRWOpenDevice in place of DEVICE whenever USEDEVICE is anything other than
            ' "0".
            Return m_SERIAL_NO
        End Get
    End Property

    ''' <summary>
    ''' 使用するデバイス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property USEDEVICE() As String
        Get
            ' Only the exact text "0" selects the serial path. Every other value, Nothing
            ' included, takes the USB branch that opens by SERIAL_NO.
            Return m_USEDEVICE
        End Get
    End Property

    ''' <summary>
    ''' ポイントカードクラスの初期化を行う
    ''' </summary>
    ''' <param name="_BAUDLATE"></param>
    ''' <param name="_PARTY"></param>
    ''' <param name="_DATABIT"></param>
    ''' <param name="_STOPBIT"></param>
    ''' <param name="_DEVICE"></param>
    ''' <param name="_SERIAL_NO"></param>
    ''' <param name="_USEDEVICE"></param>
    ''' <remarks></remarks>
    Public Shared Sub Initialize(ByVal _BAUDLATE As Integer, ByVal _PARTY As String, ByVal _DATABIT As String, _
        ByVal _STOPBIT As String, ByVal _DEVICE As String, ByVal _SERIAL_NO As String, ByVal _USEDEVICE As String)

        ' Stores the values exactly as given, without validation. Bad text in PARTY, DATABIT or
        ' STOPBIT shows up only later, when ポート設定 converts it.
        m_BAUDLATE = _BAUDLATE
        m_PARTY = _PARTY
        m_DATABIT = _DATABIT
        m_STOPBIT = _STOPBIT
        m_DEVICE = _DEVICE
        m_SERIAL_NO = _SERIAL_NO
        m_USEDEVICE = _USEDEVICE

    End Sub


    ''' <summary>
    ''' Connection test: opens the device, sets the port for serial use and runs CRWInitial. Whether
    ''' that succeeds or fails, the device is closed again, and success is reported only after the
    ''' close.
    ''' </summary>
    Public Shared Sub PointCard_connect()

        Dim lWinErr As Integer

        Dim lCount As Long
        Dim rc As Short
        Dim lRet As Integer
        Dim wFct As Integer

        ' Counts CRWResultFunction polls for the timeout check in the Initial loop below.
        lCount = 0

        If USEDEVICE = "0" Then
            ' シリアルコネクタ

            ' デバイスのＯｐｅｎ
            If CRWOpenDevice(DEVICE) <> -1 Then
                ' The lookup runs once to test for 0 and again to store the result. When it
                ' returns 0, lhDev keeps whatever value it already had.
                If CRWGetDeviceHandle(lhDev) = 0 Then
                    '失敗

                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If
            Else

                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                Exit Sub

            End If

        Else
            ' USBコネクタ

            ' デバイスのＯｐｅｎ
            If CRWOpenDevice(SERIAL_NO) <> -1 Then

                ' デバイスのｈDevの取得
                If CRWGetDeviceHandle(lhDev) = 0 Then
                    '失敗

                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If

            Else

                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                Exit Sub

            End If

        End If

        ' Port settings apply only to a serial connection. If they fail, the device is closed and
        ' lhDev is reset here, because this routine has no shared close label.
        If USEDEVICE = "0" Then
            ' シリアル識別をする

            ' ポートの設定（ボーレート、パリティ、データビット、ストップビット）
            If ポート設定() = False Then Call CRWCloseDevice(lhDev) : lhDev = 0 : Exit Sub

        End If

        '********** Initial Open起動処理 **********
        If Not blnini Then

            'Initialモード設定
            wFct = 0

            '通信回線を確立し、デバイスハンドルを取得
            rc = CRWInitial(lhDev, lWinErr, wFct, 0)

            ' A return of 0 means CRWInitial was accepted and wFct holds its function handle. Any
            ' other value goes straight to the error message and close below.
            If rc = 0 Then
                Do
                    ' lCount starts at 0 and the exit comes once it passes 100. That allows 101
                    ' polls, with lCount 0 to 100, before the loop gives up.
                    If lCount > 100 Then
                        ' タイムアウト処理
                        Exit Do

                    End If

                    'レスポンス結果確認
                    lRet = CRWResultFunction(lhDev, wFct, lWinErr)
                    ' Lets the message loop run between polls so the UI keeps repainting. Other UI
                    ' handlers can also run while this loop waits.
                    System.Windows.Forms.Application.DoEvents()

                    lCount += 1

                Loop While lRet <> 0

                    '処理結果の状態取得
                    If lWinErr <> 0 Or lRet = 997 Then

                        MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")

                        'デバイスハンドルの取得
                        If CRWGetDeviceHandle(lhDev) <= 0 Then
                            ' デバイスのclose
                            Call CRWCloseDevice(lhDev)
                            lhDev = 0
                        Else
                            ' デバイスのclose
                            lhDev = CRWGetDeviceHandle(lhDev)
                            Call CRWCloseDevice(lhDev)
                            lhDev = 0
                        End If
                        blnini = False
                        Exit Sub

                    End If

            Else

                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")

                'デバイスハンドルの取得
                If CRWGetDeviceHandle(lhDev) <= 0 Then
                    ' デバイスのclose
                    Call CRWCloseDevice(lhDev)
                    lhDev = 0
                Else
                    ' デバイスのclose
                    lhDev = CRWGetDeviceHandle(lhDev)
                    Call CRWCloseDevice(lhDev)
                    lhDev = 0
                End If

                blnini = False
                Exit Sub
            End If

            ' Records the successful Initial, but the close that follows clears it again before
            ' the routine ends.
            blnini = True

        End If


        'デバイスハンドルの取得
        If CRWGetDeviceHandle(lhDev) <= 0 Then
            ' デバイスのclose
            Call CRWCloseDevice(lhDev)
            lhDev = 0
        Else
            ' デバイスのclose
            lhDev = CRWGetDeviceHandle(lhDev)
            Call CRWCloseDevice(lhDev)
            lhDev = 0
        End If
        ' Cleared so that a later WritePointCard runs CRWInitial on a freshly opened device
        ' instead of skipping it.
        blnini = False

        MsgBox("ポイントカードの接続が確認できました。", MsgBoxStyle.Information, "情報")

    End Sub

    '------------------------------------------------------------------------------
    '   機能：ポート設定
    '   戻値：True  -  設定成功
    '   
    '------------------------------------------------------------------------------   
    Private Shared Function ポート設定() As Boolean
        ' Reads the current DCB, overwrites only the baud rate, parity, byte size and stop bits,
        ' and writes it back. Every other field keeps the value the device reported.
        Dim Dcb As CRW_DCB
        Dim Parity As Byte
        Dim ByteSize As Byte
        Dim StopBits As Byte

        ポート設定 = False

        ' The implicit string-to-Byte conversions below can raise a runtime error. That error
        ' lands on the handler, which shows it and leaves the function returning False.
        On Error GoTo ERR_ポート設定

        'ポートの設定（ボーレート、パリティ、データビット、ストップビット）

        'DCB設定値の取得
        If CRWGetCommDCBState(lhDev, Dcb) = 0 Then

            MsgBox("ポイントカードのデバイスが不正か、設定を取得できません。", MsgBoxStyle.Critical, "ｴﾗｰ")
            Exit Function
        End If

        ' Parity starts at 0 as a local Byte. Any PARTY text other than the three listed therefore
        ' gives 0, the same as "なし".
        Select Case PARTY
            Case "なし"
                Parity = 0
            Case "偶数"
                Parity = 2
            Case "奇数"
                Parity = 1
        End Select

        ' Option Strict Off allows the implicit conversion: DATABIT "8" becomes 8. Non-numeric
        ' text or a value above 255 raises an error that goes to ERR_ポート設定.
        ByteSize = DATABIT

        ' STOPBIT text is used directly as the DCB code, not as a bit count. "0" means 1 stop bit
        ' and "2" means 2, per the field comment below.
        StopBits = STOPBIT

        Dcb.BaudRate = BAUDLATE     'ボーレート
        Dcb.Parity = Parity         'パリティ ( 0 : なし, 1 : 奇数, 2 : 偶数 )
        Dcb.BYTESIZE = ByteSize     '１文字のデータビット数 ( 7 : 7bit, 8 : 8bit )
        Dcb.StopBits = StopBits     'ストップビットの長さ ( 0 : 1bit, 1 : 1.5bit, 2 : 2bit )


        If CRWSetCommDCBState(lhDev, Dcb) = 0 Then
            MsgBox("ポイントカードのデバイスが不正か、設定を取得できません。", MsgBoxStyle.Critical, "ｴﾗｰ")
            Exit Function
        End If

        ' Return leaves before the handler label, so the label's message appears only after a
        ' runtime error. The two early Exit Function paths return False.
        Return True

ERR_ポート設定:
        MsgBox(Err.Number & ":" & Err.Description & vbNewLine & "[ポート設定]", MsgBoxStyle.Critical, "ｴﾗｰ")
    End Function
    '------------------------------------------------------------------------------
    '
    '   機能：カード待ち起動
    '
    '
    Private Shared Function コマンド_カード待ち() As Boolean
        ' Starts the card wait and polls it. A poll result of 6 shows a retry message and ends
        ' with False. Any other nonzero result keeps polling, and 0 ends the loop with True. This
        ' loop has no pass counter.
        Dim wFct As Integer
        Dim rc As Integer
        Dim wWinErr As Integer

        コマンド_カード待ち = False

        On Error GoTo ESC

        'カード待ち状態
        rc = CRWWaitForCard(lhDev, wWinErr, wFct)
        ' If CRWWaitForCard is not accepted, polling is skipped and the function stays False. wFct
        ' may still be 0, in which case no function handle is closed below.
        If rc = 0 Then

            Do
                'レスポンス結果確認
                rc = CRWResultFunction(lhDev, wFct, wWinErr)
                System.Windows.Forms.Application.DoEvents()
                System.Windows.Forms.Application.DoEvents()

                If rc = 6 Then
                    コマンド_カード待ち = False
                    MsgBox("再度処理をしてください。", MsgBoxStyle.Critical, "ｴﾗｰ")
                    rc = 0

                Else
                    コマンド_カード待ち = True
                End If

            Loop Until rc = 0

        End If
' Both the normal path and runtime errors come here. The function handle from the card wait is
' closed, but the device handle is left open for the caller.
ESC:
        On Error GoTo 0
        If wFct <> 0 And lhDev <> 0 Then Call CRWCloseFunction(lhDev, wFct)

    End Function

    ''' <summary>
    ''' ポイントカードへの書き込み処理を行う
    ''' </summary>
    ''' <param name="sender">呼び出し元コントロール</param>
    ''' <param name="e">カードにかかわる情報を含んだEnventArgs</param>
    ''' <remarks></remarks>
    Public Shared Sub WritePointCard(ByVal sender As Object, ByVal e As WritePointCardFreeReservationEventArgs)

        ' Flow: date check, confirmation, open, port settings, Initial, card wait, PrintCard, card
        ' out, close. Once the device is open, the failure paths jump to Device_Close, and runtime
        ' errors go to Err_Handle.
        Dim lWinErr As Integer
        Dim wFct As Integer
        Dim rc As Short
        Dim lRet As Integer
        Dim lCount As Long

        On Error GoTo Err_Handle

        '現在日付がカードの開始日より前じゃないかチェック
        If Now.Date < e.StartDate.Date Then
            ' Only the date parts are compared, so issuing on the start date itself is allowed. A
            ' start date of tomorrow stops here, before the device is opened.
            MessageBox.Show("ポイントカード開始日以前の発行はできません。")
            Exit Sub
        End If

        ' Answering No leaves before the device is opened, so no cleanup is needed.
        If MessageBox.Show("Free予約カードを印字します。よろしいですか？", "カード印字", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
            Exit Sub
        End If

        If USEDEVICE = "0" Then
            ' シリアルコネクタ

            ' デバイスのＯｐｅｎ
            If CRWOpenDevice(DEVICE) <> -1 Then

                If CRWGetDeviceHandle(lhDev) = 0 Then
                    '失敗

                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If
            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                Exit Sub
            End If

        Else
            ' USBコネクタ

            ' デバイスのＯｐｅｎ
            If CRWOpenDevice(SERIAL_NO) <> -1 Then

                ' デバイスのｈDevの取得
                If CRWGetDeviceHandle(lhDev) = 0 Then
                    '失敗

                Else
                    lhDev = CRWGetDeviceHandle(lhDev)
                End If
            Else
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                Exit Sub
            End If
        End If

        ' A serial port that cannot be set skips Initial and the card commands and goes straight
        ' to closing the device.
        If USEDEVICE = "0" Then
            ' シリアルの場合

            ' ポートの設定（ボーレート、パリティ、データビット、ストップビット）
            If ポート設定() = False Then GoTo Device_Close
        End If

        '********** Initial Open起動処理 **********
        If Not blnini Then

            'Initialモード設定
            wFct = 0

            '通信回線を確立し、デバイスハンドルを取得
            rc = CRWInitial(lhDev, lWinErr, wFct, 0)

            ' As in the connection test, at most 101 results are checked, and a refused CRWInitial, a
            ' Windows error or a final 997 closes the device.
            If rc = 0 Then
                Do
                    If lCount > 100 Then Exit Do

                    'レスポンス結果確認
                    lRet = CRWResultFunction(lhDev, wFct, lWinErr)
                    System.Windows.Forms.Application.DoEvents()

                    lCount += 1
                Loop Until lRet = 0
            End If
            If rc <> 0 Or lWinErr <> 0 Or lRet = 997 Then
                MsgBox("ポイントカードの接続が確認できません。", MsgBoxStyle.Critical, "確認")
                GoTo Device_Close
            End If

            ' Set after the poll checks pass. The close at Device_Close clears it again for the
            ' next call.
            blnini = True

        End If
        '**************************************************
        'コマンド起動

        'カード待ち起動
        If コマンド_カード待ち() = False Then GoTo Device_Close

        '印字処理
        PrintCard(sender, e)


        'カード搬送処理
        rc = CRWCardOut(lhDev, lWinErr, wFct, 1)
        ' The card is moved out with mode 1 after PrintCard returns. PrintCard gives no result
        ' back, so this runs whichever path PrintCard took. The poll here has no pass counter.
        If rc = 0 Then
            Do

                'レスポンス結果確認
                lRet = CRWResultFunction(lhDev, wFct, lWinErr)
                System.Windows.Forms.Application.DoEvents()

            Loop Until lRet = 0
        End If

        ' デバイスのclose
Device_Close:
        ' Shared close for success and for the failure jumps above. It uses the same
        ' lookup-then-close pattern as PointCard_connect, and afterwards lhDev is 0.
        If CRWGetDeviceHandle(lhDev) <= 0 Then
            Call CRWCloseDevice(lhDev)
            lhDev = 0
        Else

            lhDev = CRWGetDeviceHandle(lhDev)
            Call CRWCloseDevice(lhDev)
            lhDev = 0
        End If

        blnini = False


        ' Keeps the normal path out of Err_Handle.
        Exit Sub

Err_Handle:
        MsgBox(Err.Number & ":" & Err.Description & vbNewLine & "[cmdPoint_Click]", MsgBoxStyle.Critical, "ｴﾗｰ")
        ' The error path closes the stored lhDev directly, without the handle lookup used at
        ' Device_Close.
        If lhDev <> 0 Then Call CRWCloseDevice(lhDev) : lhDev = 0
        blnini = False


    End Sub

    ''' <summary>
    ''' カードに情報を印字する
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Shared Sub PrintCard(ByVal sender As Object, ByVal e As WritePointCardFreeReservationEventArgs)

        ' Reads the card's stored ID, prepares the name text, writes the ID to track 1 and
        ' verifies it, and then queues each print line with CRWPrintData at a y position DirPos
        ' that grows after every line. CRWPrint prints them all at the end. Every command is
        ' checked through Print_CRWResultFunction, and wFct is overwritten by each command.
        Dim rc As Integer
        Dim wFct As Integer

        Dim lWinErr As Integer

        Dim iSts As Integer
        Dim lISO1 As Integer
        Dim lISO2 As Integer
        Dim lISO3 As Integer
        Dim lJIS2 As Integer

        Dim strCardPatientNo As String = ""
        Dim bytData(4096) As Byte
        Dim lpBuffer As Integer
        Dim iLength As Integer

        Dim bWarning As Boolean
        Dim DirPos As Integer

        Dim strValue As String

        Dim strDeposit As String
        Dim strMsg As String
        Dim strKanaName As String
        Dim st As String
        Dim strMessage(3) As String
        Dim strSama As String

        Dim intI As Short


        On Error GoTo ESC

        '磁気読み込み
        iSts = CRWReadMSData(lhDev, lWinErr, wFct, 10, 0)
        ' The read and the CRWGetMSData call below both pass the track value 10, so they have to
        ' change together.
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        ' ASCIIEncoding turns any byte above 127 into "?". A stored ID is therefore compared as
        ' plain ASCII text.
        Dim encoding As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding
        ' bytData keeps its 4097 bytes, room for any track's data, and its address is what
        ' CRWGetMSData receives.

        ' Pinned so the array cannot move while the DLL writes to the address taken from it. ESC frees it.
        Dim handle As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(bytData, System.Runtime.InteropServices.GCHandleType.Pinned)
        ' The pinned address is narrowed to a 32-bit Integer to match the declared parameter of
        ' CRWGetMSData.
        lpBuffer = handle.AddrOfPinnedObject().ToInt32()

        'MS書き込みバージョンでカルテチェック
        iSts = CRWGetMSData(lhDev, lWinErr, wFct, 10, iLength, lpBuffer)
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        'カルテ№と一致しているかチェック
        strCardPatientNo = encoding.GetString(bytData, 0, iLength)
        ' A blank read (iLength 0) is treated as a new card, with no prompt. For example, stored
        ' "1234" with PatientID 5678 asks before overwriting, while stored "5678" continues
        ' silently.
        If strCardPatientNo <> "" Then
            If strCardPatientNo <> e.PatientID.ToString Then
                If System.Windows.Forms.MessageBox.Show("カードが違います。" & _
                        "上書きしてもよろしいですか？", _
                        "確認", System.Windows.Forms.MessageBoxButtons.YesNo) = DialogResult.No Then
                    GoTo ESC
                End If
            End If
        End If

        strKanaName = String.Empty

        '患者名の挿入先がカナミだった場合にはこの間にカナミへ挿入する
        If e.WriteKanaName = True Then

            '半角→全角の変換を行っている
            strKanaName = StrConv(e.KanaName.Trim, VbStrConv.Wide).Replace("　", " ")
            ' Length is counted after the wide conversion and the space replacement. A
            ' 12-character kana name keeps its first 10 characters and sets the warning.
            If Len(strKanaName) > 10 Then
                bWarning = True
                strKanaName = Mid(strKanaName, 1, 10)
            End If
        End If

        'GAIJI区分がある場合を考慮
        st = e.PatientName.Trim
        ' When SearchedChar counts any character in the name, the name is rebuilt character by
        ' character from the wide-converted kana through fn_GetChr, which returns unlisted
        ' characters unchanged. The kana line is then dropped, and its warning is cleared.
        If SearchedChar(st) <> 0 Then
            e.PatientName = String.Empty

            strMsg = StrConv(e.KanaName, VbStrConv.Wide)
            For intI = 1 To Len(strMsg)
                e.PatientName = e.PatientName & fn_GetChr(Mid(strMsg, intI, 1))
            Next intI

            strKanaName = String.Empty
            bWarning = False
        End If

        '半角→全角の変換を行っている
        e.PatientName = StrConv(e.PatientName, VbStrConv.Wide).Trim.Replace("　", " ")
        ' Length is checked after trimming the wide-converted name. For example, 12 characters
        ' become the first 10 with ESC "e10" in front, and 8 characters keep all 8 with ESC "e20"
        ' in front.
        If Len(e.PatientName.Trim) > 10 Then
            e.PatientName = Mid(e.PatientName, 1, 10)
            e.PatientName = ChrW(27) & "e10" & e.PatientName
            bWarning = True
        Else
            e.PatientName = ChrW(27) & "e20" & e.PatientName
        End If

        ' bWarning can come from the kana truncation or the name truncation. The prompt mentions
        ' フリガナ only when the kana line is printed.
        If bWarning = True AndAlso MessageBox.Show("患者名" & IIf(e.WriteKanaName = True, "またはフリガナ", "") & "が長いため、全て印字することができません。" & vbCrLf & "このまま印字してもよろしいですか？", "確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
            GoTo ESC
        End If

        ' The ID goes to track 1 with its own length as the size argument.
        rc = CRWSetMSData(lhDev, lWinErr, wFct, 1, Len(e.PatientID.ToString), e.PatientID.ToString)  'カルテ№書き込み
        If Not Print_CRWResultFunction(rc, lhDev, wFct, lWinErr) Then GoTo ESC

        ' Setting the data only stages it; this call performs the track 1 write that the
        ' verification below checks.
        rc = CRWWriteMSData(lhDev, lWinErr, wFct, 1)    'カルテ№書き込み
        If Not Print_CRWResultFunction(rc, lhDev, wFct, lWinErr) Then GoTo ESC

        ' Verification runs after the write. Printing continues only when track 1 (lISO1) verified.
        rc = CRWMSDataVerify(lhDev, lWinErr, wFct, 5)        'MS書き込みデータ照合起動
        If Not Print_CRWResultFunction(rc, lhDev, wFct, lWinErr) Then GoTo ESC

        rc = CRWMSResultVerify(lhDev, lWinErr, wFct, lISO1, lISO2, lISO3, lJIS2) 'MS書き込みデータ取得
        If Not Print_CRWResultFunction(rc, lhDev, wFct, lWinErr) Then GoTo ESC
        If lISO1 <> 0 Then
            MsgBox("磁気データを書き込めません。再度処理をしてください。", MsgBoxStyle.Critical, "ｴﾗｰ")
            GoTo ESC
        End If

        'カードの上書きに備えて印字データを消去
        rc = CRWErasePrint(lhDev, lWinErr, wFct)
        ' Erasing runs before the print buffer is cleared and refilled, so any text already on the
        ' card does not remain under the new print.
        If Not Print_CRWResultFunction(rc, lhDev, wFct, lWinErr) Then GoTo ESC

        ' 印字バッファのクリア
        rc = CRWPrintBufferClear(lhDev, lWinErr, wFct)
        If Not Print_CRWResultFunction(rc, lhDev, wFct, lWinErr) Then GoTo ESC

        ' カルテ№
        DirPos = 0
        ' Arguments after wFct are x, y (DirPos) and style 1. Labels use x 0 and values x 140, so
        ' the two sit on the same row.
        iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, "カルテNo")
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        ' Right-aligns the number within 10 Shift_JIS bytes by padding with 10 spaces and keeping
        ' the last 10 bytes. For example, "12345" becomes 15 bytes, which leaves "     12345".
        st = Space(10) & e.MedicalNo.Trim

        Dim encode As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim bytes() As Byte = encode.GetBytes(st)

        If bytes.Length >= 10 Then
            st = encode.GetString(bytes, (bytes.Length - 10), 10)
        End If

        iSts = CRWPrintData(lhDev, lWinErr, wFct, 140, DirPos, 1, st)
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        ' Rows step by 30, except that the name row steps 60 and the date and message rows step
        ' 35.
        DirPos += 30


        '追加カルテNo対応 
        If e.MedicalNo2 <> String.Empty Then
            ' The extra numbers are right-aligned by characters with Right, not by bytes as above.
            ' VB's = treats Nothing as equal to String.Empty, so a Nothing value also skips the
            ' row.
            st = Right(Space(10) & e.MedicalNo2.Trim, 10)
            iSts = CRWPrintData(lhDev, lWinErr, wFct, 140, DirPos, 1, st)
            If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC
            DirPos += 30
        End If

        '追加カルテNo対応 
        If e.MedicalNo3 <> String.Empty Then
            st = Right(Space(10) & e.MedicalNo3.Trim, 10)
            iSts = CRWPrintData(lhDev, lWinErr, wFct, 140, DirPos, 1, st)
            If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC
            DirPos += 30
        End If

        '患者名の挿入先がフリガナだった場合にはこの間に患者名を挿入する
        If e.WriteKanaName = True Then

            ' Uses the kana text prepared earlier. It is empty when SearchedChar replaced the
            ' name, but the row still prints and DirPos still advances.
            iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, strKanaName)
            If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC
            DirPos += 30


        End If

        '患者名の挿入
        strSama = ChrW(27) & "e00様"
        ' Appends ESC "e00" and 様 after the name. For example, ESC "e20山田太郎" becomes ESC "e20山田太郎"
        ' + ESC "e00様".
        e.PatientName = e.PatientName & strSama


        iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, e.PatientName.Trim)
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC
        ' The name row advances twice the usual step before the point rows.
        DirPos += 60

        ' 今回発行P
        iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, "今回発行P")
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        If e.AddingPoint = 0 Then
            strValue = "0P"
        Else
            ' For example, 12345 becomes "12,345P", and PadLeft(10) below gives "   12,345P" at x
            ' 140.
            strValue = Format(e.AddingPoint, "#,###,##0") & "P"
        End If

        iSts = CRWPrintData(lhDev, lWinErr, wFct, 140, DirPos, 1, strValue.PadLeft(10))
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC
        DirPos += 30

        ' 今回使用P
        iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, "今回使用P")
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        If e.UsedPoint = 0 Then
            strValue = "0P"
        Else
            strValue = Format(e.UsedPoint, "#,###,##0") & "P"
        End If
        iSts = CRWPrintData(lhDev, lWinErr, wFct, 140, DirPos, 1, strValue.PadLeft(10))
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        DirPos += 30

        ' 現在P
        iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, "現在P")
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        ' The balance is formatted even when it is 0 ("0P"). A negative balance prints with a
        ' leading minus, for example "-1,234P".
        strValue = Format(e.PointBalance, "#,###,##0") & "P"

        iSts = CRWPrintData(lhDev, lWinErr, wFct, 140, DirPos, 1, strValue.PadLeft(10))
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC
        DirPos += 30

        ' 有効期限
        iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, "有効期限  " & e.ExpireDate)
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        DirPos += 35

        ' 前受金残
        If e.WriteDeposit = True Then

            iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, "前受金残")
            If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

            strDeposit = Format(e.Deposit, "#,###,##0") & "円"
            ' The deposit uses x 115 and width 11 instead of 140 and 10. For example, 50000
            ' becomes "50,000円" padded on the left to 11 characters.
            iSts = CRWPrintData(lhDev, lWinErr, wFct, 115, DirPos, 1, strDeposit.PadLeft(11))
            If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

            DirPos += 30
        End If

        ' 来院日 
        If e.VisitedDate <> Nothing Then
            ' For a Date, Nothing compares as the default date value, so an unset visit date
            ' prints the label alone.
            iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, "来院日　  " & Format(e.VisitedDate, "yyyy/MM/dd"))
        Else
            iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, "来院日　")
        End If
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        DirPos += 35
        ' 次回検診時期
        If e.NextVisitDate <> Nothing Then
            ' st carries VIsitTime to the message row printed next at x 40. With no next date,
            ' both the date and that row are empty strings, but both rows are still sent and
            ' DirPos still advances.
            strValue = e.NextVisitDate.Date.ToString("yyyy/MM/dd")
            st = e.VIsitTime
        Else
            strValue = String.Empty
            st = String.Empty


        End If
        iSts = CRWPrintData(lhDev, lWinErr, wFct, 0, DirPos, 1, e.NextVisitTitle & "  " & strValue)
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC


        DirPos += 35

        ' メッセージ
        iSts = CRWPrintData(lhDev, lWinErr, wFct, 40, DirPos, 1, st)
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC

        DirPos += 35


        ' strMessage(0) stays unused, and indexes 1 to 3 hold the three messages. A Nothing
        ' message has Len 0 and leaves its entry as Nothing. A letter and its voicing mark (ｶﾞ) map
        ' as one pair.
        For intI = 1 To Len(e.Message1)
            strMsg = Mid(e.Message1, intI, 2)
            ' Worked example for "ｶﾞﾝ": at 1 the pair "ｶﾞ" maps to its code, so the index skips to
            ' 3, and there Mid returns only "ﾝ", which maps alone. For "ｱｲ", the pair is not in
            ' the table, so just "ｱ" is mapped.
            If fn_GetChr(strMsg) <> strMsg Then intI += 1 Else strMsg = Mid(e.Message1, intI, 1)
            strMessage(1) = strMessage(1) & fn_GetChr(strMsg)

        Next intI

        For intI = 1 To Len(e.Message2)
            strMsg = Mid(e.Message2, intI, 2)
            If fn_GetChr(strMsg) <> strMsg Then intI += 1 Else strMsg = Mid(e.Message2, intI, 1)
            strMessage(2) = strMessage(2) & fn_GetChr(strMsg)

        Next intI

        For intI = 1 To Len(e.Message3)
            strMsg = Mid(e.Message3, intI, 2)
            If fn_GetChr(strMsg) <> strMsg Then intI += 1 Else strMsg = Mid(e.Message3, intI, 1)
            strMessage(3) = strMessage(3) & fn_GetChr(strMsg)

        Next intI

        ' Message 1 is always printed, and an unset message prints as an empty string.
        iSts = CRWPrintData(lhDev, lWinErr, wFct, 10, DirPos, 1, strMessage(1))
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC
        DirPos += 30

        ' Messages 2 and 3 print only without MedicalNo2. For example, with deposit but no kana,
        ' message 2 prints and message 3 does not; with both deposit and kana, neither prints.
        ' MedicalNo3 does not affect this choice.
        If e.MedicalNo2 = String.Empty Then

            If Not (e.WriteDeposit = True AndAlso e.WriteKanaName = True) Then
                iSts = CRWPrintData(lhDev, lWinErr, wFct, 10, DirPos, 1, strMessage(2))
                If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC
                DirPos += 30
            End If

            If Not (e.WriteDeposit = True OrElse e.WriteKanaName = True) Then
                iSts = CRWPrintData(lhDev, lWinErr, wFct, 10, DirPos, 1, strMessage(3))
                If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC
                DirPos += 30
            End If

        End If

        '印字実行
        iSts = CRWPrint(lhDev, lWinErr, wFct, 7)
        ' The ID has already been written to track 1 and verified by this point. A failure in any
        ' print step therefore leaves the new ID on the card.
        If Not Print_CRWResultFunction(iSts, lhDev, wFct, lWinErr) Then GoTo ESC


' Reached on success as well as on failure. A runtime error that jumped here is shown first. The
' pinned buffer is freed, and only the function handle last stored in wFct is closed.
ESC:
        If Err.Number <> 0 Then MsgBox(Err.Number & ":" & Err.Description & vbNewLine & "[PrintCard]", MsgBoxStyle.Critical, "ｴﾗｰ")
        On Error GoTo 0
        ' A jump here from the first read happens before Alloc. The handle is then still the
        ' default structure, IsAllocated is False, and no Free is attempted.
        If handle.IsAllocated Then handle.Free()
        If wFct <> 0 And lhDev <> 0 Then Call CRWCloseFunction(lhDev, wFct)

    End Sub

    ''' <summary>
    ''' 関数の結果を返却する
    ''' </summary>
    ''' <param name="iSts"></param>
    ''' <param name="lhDev"></param>
    ''' <param name="lFunction"></param>
    ''' <param name="lWinErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function Print_CRWResultFunction(ByVal iSts As Integer, ByVal lhDev As Integer, ByVal lFunction As Integer, ByRef lWinErr As Integer) As Boolean

        ' Returns False with a message when the command was not accepted. Otherwise it polls the
        ' function handle with no pass counter until 0 and returns True, whatever lWinErr then
        ' holds. Because lWinErr is ByRef, the caller's variable receives that value.
        On Error GoTo Err_Handle

        Dim rc As Integer
        Print_CRWResultFunction = False

        If iSts <> 0 Then
            MsgBox("印字できません。再度処理をしてください。", MsgBoxStyle.Critical, "ｴﾗｰ")
            Exit Function
        End If

        Do
            'レスポンス結果確認
            rc = CRWResultFunction(lhDev, lFunction, lWinErr)
            System.Windows.Forms.Application.DoEvents()

        Loop Until rc = 0

        Return True

' A runtime error while polling returns False after the message.
Err_Handle:
        MsgBox(Err.Number & ":" & Err.Description & vbNewLine & "[Print_CRWResultFunction]", MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' 半角カナを印字用のコードに置き換える
    ''' </summary>
    ''' <param name="p_Str">置き換える文字列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function fn_GetChr(ByRef p_Str As String) As String

        ' Returns the listed code with ChrW(14) prepended for each string in the table, for
        ' example "ｶ" gives ChrW(14) & "6" and "ｶﾞ" gives ChrW(14) & "6^". Any other string comes
        ' back unchanged, which callers use as the not-found test. p_Str is never modified.
        On Error GoTo Err_Handle

        Dim iRet As Boolean

        iRet = True
        fn_GetChr = p_Str

        Select Case p_Str
            Case "ｱ"
                fn_GetChr = "1"
            Case "ｧ"
                fn_GetChr = "'"
            Case "ｲ"
                fn_GetChr = "2"
            Case "ｨ"
                fn_GetChr = "("
            Case "ｳ"
                fn_GetChr = "3"
            Case "ｩ"
                fn_GetChr = ")"
            Case "ｴ"
                fn_GetChr = "4"
            Case "ｪ"
                fn_GetChr = "*"
            Case "ｵ"
                fn_GetChr = "5"
            Case "ｫ"
                fn_GetChr = "+"
            Case "ｶ"
                fn_GetChr = "6"
            Case "ｶﾞ"
                fn_GetChr = "6^"
            Case "ｷ"
                fn_GetChr = "7"
            Case "ｷﾞ"
                fn_GetChr = "7^"
            Case "ｸ"
                fn_GetChr = "8"
            Case "ｸﾞ"
                fn_GetChr = "8^"
            Case "ｹ"
                fn_GetChr = "9"
            Case "ｹﾞ"
                fn_GetChr = "9^"
            Case "ｺ"
                fn_GetChr = ":"
            Case "ｺﾞ"
                fn_GetChr = ":^"
            Case "ｻ"
                fn_GetChr = ";"
            Case "ｻﾞ"
                fn_GetChr = ";^"
            Case "ｼ"
                fn_GetChr = "<"
            Case "ｼﾞ"
                fn_GetChr = "<^"
            Case "ｽ"
                fn_GetChr = "="
            Case "ｽﾞ"
                fn_GetChr = "=^"
            Case "ｾ"
                fn_GetChr = ">"
            Case "ｾﾞ"
                fn_GetChr = ">^"
            Case "ｿ"
                fn_GetChr = "?"
            Case "ｿﾞ"
                fn_GetChr = "?^"
            Case "ﾀ"
                fn_GetChr = "@"
            Case "ﾀﾞ"
                fn_GetChr = "@^"
            Case "ﾁ"
                fn_GetChr = "A"
            Case "ﾁﾞ"
                fn_GetChr = "A^"
            Case "ﾂ"
                fn_GetChr = "B"
            Case "ﾂﾞ"
                fn_GetChr = "B^"
            Case "ｯ"
                fn_GetChr = "/"
            Case "ﾃ"
                fn_GetChr = "C"
            Case "ﾃﾞ"
                fn_GetChr = "C^"
            Case "ﾄ"
                fn_GetChr = "D"
            Case "ﾄﾞ"
                fn_GetChr = "D^"
            Case "ﾅ"
                fn_GetChr = "E"
            Case "ﾆ"
                fn_GetChr = "F"
            Case "ﾇ"
                fn_GetChr = "G"
            Case "ﾈ"
                fn_GetChr = "H"
            Case "ﾉ"
                fn_GetChr = "I"
            Case "ﾊ"
                fn_GetChr = "J"
            Case "ﾊﾞ"
                fn_GetChr = "J^"
            Case "ﾊﾟ"
                fn_GetChr = "J_"
            Case "ﾋ"
                fn_GetChr = "K"
            Case "ﾋﾞ"
                fn_GetChr = "K^"
            Case "ﾋﾟ"
                fn_GetChr = "K_"
            Case "ﾌ"
                fn_GetChr = "L"
            Case "ﾌﾞ"
                fn_GetChr = "L^"
            Case "ﾌﾟ"
                fn_GetChr = "L_"
            Case "ﾍ"
                fn_GetChr = "M"
            Case "ﾍﾞ"
                fn_GetChr = "M^"
            Case "ﾍﾟ"
                fn_GetChr = "M_"
            Case "ﾎ"
                fn_GetChr = "N"
            Case "ﾎﾞ"
                fn_GetChr = "N^"
            Case "ﾎﾟ"
                fn_GetChr = "N_"
            Case "ﾏ"
                fn_GetChr = "O"
            Case "ﾐ"
                fn_GetChr = "P"
            Case "ﾑ"
                fn_GetChr = "Q"
            Case "ﾒ"
                fn_GetChr = "R"
            Case "ﾓ"
                fn_GetChr = "S"
            Case "ﾔ"
                fn_GetChr = "T"
            Case "ｬ"
                fn_GetChr = ","
            Case "ﾕ"
                fn_GetChr = "U"
            Case "ｭ"
                fn_GetChr = "-"
            Case "ﾖ"
                fn_GetChr = "V"
            Case "ｮ"
                fn_GetChr = "."
            Case "ﾗ"
                fn_GetChr = "W"
            Case "ﾘ"
                fn_GetChr = "X"
            Case "ﾙ"
                fn_GetChr = "Y"
            Case "ﾚ"
                fn_GetChr = "Z"
            Case "ﾛ"
                fn_GetChr = "["
            Case "ﾜ"
                fn_GetChr = "\"
            Case "ｦ"
                fn_GetChr = "&"
            Case "ﾝ"
                fn_GetChr = "]"
            Case "ｰ"
                fn_GetChr = "0"
            ' Leaves the result equal to the input and skips the ChrW(14) prefix.
            Case Else
                iRet = False
        End Select

        If iRet = True Then

            'カナ印字用のシフトコードを付加
            fn_GetChr = ChrW(14) & fn_GetChr

        End If

        Exit Function

Err_Handle:
        MsgBox(Err.Number & ":" & Err.Description & vbNewLine & "[fn_GetChr]", MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' 文字列検索処理(GAIJI区分の検索処理)
    ''' </summary>
    ''' <param name="sBuff"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SearchedChar(ByRef sBuff As String) As Short

        ' Counts characters that pass neither check: full-width spaces are removed first,
        ' characters whose Asc value falls in the listed ranges are skipped, and of the rest only
        ' two-byte Shift_JIS characters with a lead/trail byte outside the ignored ranges are
        ' counted.
        Dim byteCount As Integer
        Dim lCode As Integer = 0
        Dim lLen As Integer
        Dim lCnt As Integer = 0
        Dim lGaijiCount As Integer = 0
        Dim strGaiji As String = ""
        Dim stChar As String

        '外字と判定した文字数を返します。
        SearchedChar = 0

        stChar = ""

        strGaiji = sBuff
        strGaiji = Replace(strGaiji, "　", "")

        lLen = Len(strGaiji)
        For lCnt = 1 To lLen
            stChar = Mid(strGaiji, lCnt, 1)
            lCode = Asc(stChar)

            If Asc(Mid(strGaiji, lCnt, 1)) >= -32097 And Asc(Mid(strGaiji, lCnt, 1)) <= -32015 Then
            ElseIf Asc(Mid(strGaiji, lCnt, 1)) >= -31935 And Asc(Mid(strGaiji, lCnt, 1)) <= -31853 Then
            ElseIf Asc(Mid(strGaiji, lCnt, 1)) >= -32177 And Asc(Mid(strGaiji, lCnt, 1)) <= -32168 Then
            ElseIf Asc(Mid(strGaiji, lCnt, 1)) >= -32160 And Asc(Mid(strGaiji, lCnt, 1)) <= -32135 Then
            ElseIf Asc(Mid(strGaiji, lCnt, 1)) >= -32440 And Asc(Mid(strGaiji, lCnt, 1)) <= -32364 Then
            ElseIf Asc(Mid(strGaiji, lCnt, 1)) = -31850 Then
            Else

                Dim byteArray() As Byte

                ' Characters that take one byte in Shift_JIS are never counted.
                byteCount = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(Chr(lCode))

                If byteCount = 2 Then
                    '文字列を一文字ごとにバイト配列へ変換し、頭が10進数で136～151は漢字なので無視してループ
                    byteArray = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(stChar)

                    ' For example, a lead byte of 140 is ignored, while a lead byte of 240 falls
                    ' to the Else branch and is counted.
                    If byteArray(0) >= 136 And byteArray(0) < 152 Then
                        '無視
                    ElseIf byteArray(0) = 152 And byteArray(1) <= 114 Then
                        '無視
                    ElseIf byteArray(0) >= 152 And byteArray(0) < 234 Then
                        '無視
                    ElseIf byteArray(0) = 234 And byteArray(1) <= 164 Then
                        '無視
                    Else
                        lGaijiCount = lGaijiCount + 1
                    End If
                End If

            End If
        Next lCnt

        ' The count is returned as a Short, and PrintCard only tests it against 0.
        SearchedChar = lGaijiCount

    End Function


End Class
