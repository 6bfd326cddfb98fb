' Carries the data for one WritePointCard event: a start time, patient identifiers and names,
' point figures, visit and expiry dates, three message lines, and flags for the deposit and
' kana-name output. An instance is built either empty through the default constructor and then
' filled through the properties, or in one step through the 21-argument constructor. Each property
' reads and writes its own private field directly, with no validation and no link to any other
' field. Because every setter is public, any code holding the instance can change a value after
' the event is raised.
Imports System

''' <summary>
''' WritePointCardイベントの引数を格納するクラス
''' </summary>
Public Class WritePointCardEventArgs
    Inherits EventArgs

#Region "インスタンス変数"
    Private m_StartDate As DateTime                                         ' 処理開始日時
    Private m_PatientID As Integer
    ''' <summary>
    ''' These string fields start as String.Empty, so a default-constructed instance returns empty
    ''' strings from them rather than Nothing.
    ''' </summary>
    Private m_MedicalNo As String = String.Empty
    Private m_MedicalNo2 As String = String.Empty
    Private m_MedicalNo3 As String = String.Empty
    Private m_PatientName As String = String.Empty
    Private m_KanaName As String = String.Empty
    Private m_AddingPoint As Integer
    Private m_UsedPoint As Integer
    Private m_PointBalance As Integer
    ''' <summary>
    ''' ExpireDate is kept as text, not as a DateTime, and is never parsed here. Unlike the other
    ''' strings it has no initializer, so it is Nothing until assigned.
    ''' </summary>
    Private m_ExpireDate As String
    ''' <summary>
    ''' DateTime fields that are never assigned hold DateTime.MinValue.
    ''' </summary>
    Private m_VisitedDate As DateTime
    ''' <summary>
    ''' NextVisitTitle also has no initializer and is Nothing until set.
    ''' </summary>
    Private m_NextVisitTitle As String
    Private m_NextVisitDate As DateTime
    Private m_Message1 As String = String.Empty
    Private m_Message2 As String = String.Empty
    Private m_Message3 As String = String.Empty
    Private m_Unlimited As Boolean                                          ' 無期限利用フラグ
    ''' <summary>
    ''' WriteDeposit and Deposit are stored independently, so setting one never changes the other.
    ''' </summary>
    Private m_WriteDeposit As Boolean
    Private m_Deposit As Decimal
    Private m_WriteKanaName As Boolean
#End Region

#Region "コンストラクタ"
    ''' <summary>
    ''' デフォルトのコンストラクタ
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' イベント引数を作成します。
    ''' </summary>
    ''' <param name="startDate">処理開始日時</param>
    Public Sub New(ByVal startDate As DateTime, ByVal unlimited As Boolean, ByVal patientID As Integer, ByVal medicalNo As String, ByVal medicalNo2 As String, ByVal medicalNo3 As String, ByVal patientName As String, ByVal kanaName As String, ByVal addingPoint As Integer, ByVal usedPoint As Integer, ByVal pointBalance As Integer, ByVal expireDate As String, ByVal visitedDate As DateTime, ByVal nextVisitTitle As String, ByVal nextVisitDate As DateTime, ByVal message1 As String, ByVal message2 As String, ByVal message3 As String, ByVal writeDeposit As Boolean, ByVal deposit As Decimal, ByVal writeKanaName As Boolean)
        ' データのコピー
        m_StartDate = startDate
        ' The parameter order differs from the field order: unlimited comes second. Callers pass
        ' all 21 values by position, so swapping two arguments of the same type still compiles.
        ' Examples are medicalNo and medicalNo2, or addingPoint and usedPoint.
        m_Unlimited = unlimited
        m_PatientID = patientID
        ' Arguments are stored as passed, so a Nothing argument replaces the String.Empty
        ' initializer for that field.
        m_MedicalNo = medicalNo
        m_MedicalNo2 = medicalNo2
        m_MedicalNo3 = medicalNo3
        m_PatientName = patientName
        m_KanaName = kanaName
        m_AddingPoint = addingPoint
        m_UsedPoint = usedPoint
        ' The balance is not derived from the other point values. For example, adding 10 and using
        ' 5 with a balance of 100 is kept exactly as given.
        m_PointBalance = pointBalance
        m_ExpireDate = expireDate
        m_VisitedDate = visitedDate
        m_NextVisitTitle = nextVisitTitle
        m_NextVisitDate = nextVisitDate
        m_Message1 = message1
        m_Message2 = message2
        m_Message3 = message3
        m_WriteDeposit = writeDeposit
        m_Deposit = deposit
        m_WriteKanaName = writeKanaName
    End Sub
#End Region

#Region "処理開始日時"
    ''' <summary>
    ''' 処理開始日時
    ''' </summary>
    Public Property StartDate() As DateTime
        Get
            Return m_StartDate
        End Get
        Set(ByVal value As DateTime)
            ' Setters accept any value without checks. A handler that assigns a property changes
            ' the same object that was passed to it.
            m_StartDate = value
        End Set
    End Property

    Public Property Unlimited() As Boolean
        Get
            Return m_Unlimited
        End Get
        Set(ByVal value As Boolean)
            m_Unlimited = value
        End Set
    End Property

    Public Property PatientID() As Integer
        Get
            Return m_PatientID
        End Get
        Set(ByVal value As Integer)
            m_PatientID = value
        End Set
    End Property

    Public Property MedicalNo() As String
        Get
            Return m_MedicalNo
        End Get
        Set(ByVal value As String)
            m_MedicalNo = value
        End Set
    End Property

    Public Property MedicalNo2() As String
        Get
            Return m_MedicalNo2
        End Get
        Set(ByVal value As String)
            m_MedicalNo2 = value
        End Set
    End Property

    Public Property MedicalNo3() As String
        Get
            Return m_MedicalNo3
        End Get
        Set(ByVal value As String)
            m_MedicalNo3 = value
        End Set
    End Property

    Public Property PatientName() As String
        Get
            Return m_PatientName
        End Get
        Set(ByVal value As String)
            m_PatientName = value
        End Set
    End Property

    Public Property KanaName() As String
        Get
            Return m_KanaName
        End Get
        Set(ByVal value As String)
            m_KanaName = value
        End Set
    End Property

    Public Property AddingPoint() As Integer
        Get
            Return m_AddingPoint
        End Get
        Set(ByVal value As Integer)
            m_AddingPoint = value
        End Set
    End Property

    Public Property UsedPoint() As Integer
        Get
            Return m_UsedPoint
        End Get
        Set(ByVal value As Integer)
            m_UsedPoint = value
        End Set
    End Property

    Public Property PointBalance() As Integer
        Get
            Return m_PointBalance
        End Get
        Set(ByVal value As Integer)
            m_PointBalance = value
        End Set
    End Property

    Public Property ExpireDate() As String
        Get
            ' May return Nothing when the default constructor was used and no value was assigned.
            Return m_ExpireDate
        End Get
        Set(ByVal value As String)
            m_ExpireDate = value
        End Set
    End Property

    Public Property VisitedDate() As DateTime
        Get
            Return m_VisitedDate
        End Get
        Set(ByVal value As DateTime)
            m_VisitedDate = value
        End Set
    End Property

    Public Property NextVisitTitle() As String
        Get
            ' May return Nothing in the same way as ExpireDate.
            Return m_NextVisitTitle
        End Get
        Set(ByVal value As String)
            m_NextVisitTitle = value
        End Set
    End Property

    Public Property NextVisitDate() As DateTime
        Get
            ' Returns DateTime.MinValue if no date was ever supplied, so readers cannot tell "no
            ' next visit" apart from an unset value.
            Return m_NextVisitDate
        End Get
        Set(ByVal value As DateTime)
            m_NextVisitDate = value
        End Set
    End Property

    Public Property Message1() As String
        Get
            Return m_Message1
        End Get
        Set(ByVal value As String)
            m_Message1 = value
        End Set
    End Property

    Public Property Message2() As String
        Get
            Return m_Message2
        End Get
        Set(ByVal value As String)
            m_Message2 = value
        End Set
    End Property

    Public Property Message3() As String
        Get
            Return m_Message3
        End Get
        Set(ByVal value As String)
            m_Message3 = value
        End Set
    End Property

    Public Property WriteDeposit() As Boolean
        Get
            Return m_WriteDeposit
        End Get
        Set(ByVal value As Boolean)
            m_WriteDeposit = value
        End Set
    End Property

    Public Property Deposit() As Decimal
        Get
            ' Returned whatever WriteDeposit holds. Nothing in this class decides whether the
            ' amount is used.
            Return m_Deposit
        End Get
        Set(ByVal value As Decimal)
            m_Deposit = value
        End Set
    End Property

    Public Property WriteKanaName() As Boolean
        Get
            ' This flag is independent of KanaName, which keeps its text whether this flag is True
            ' or False.
            Return m_WriteKanaName
        End Get
        Set(ByVal value As Boolean)
            m_WriteKanaName = value
        End Set
    End Property
#End Region
End Class
