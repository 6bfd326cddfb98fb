''' <summary>
''' Carries one patient's record to event handlers: identity numbers and names, point counts, an
''' expiry value, visit dates, up to three message lines, a deposit amount, and Boolean switches
''' stored beside some of those values. It is a plain mutable holder derived from EventArgs, and no
''' member computes, validates or formats anything. A raiser either fills every value positionally
''' through the long constructor, or starts from the empty constructor and sets properties one by
''' one. Handlers then read the values back through the properties.
''' </summary>
Public Class WritePointCardFreeReservationEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Date fields never assigned hold Date.MinValue (midnight, 1 January 0001), and numeric fields
    ''' hold zero, so readers cannot tell an unset value from a deliberate one.
    ''' </summary>
    Private m_StartDate As Date
    Private m_PatientID As Integer
    ''' <summary>
    ''' These strings start as String.Empty, so an instance built with the empty constructor returns
    ''' empty text for them. The full constructor overwrites them with whatever it receives,
    ''' including Nothing.
    ''' </summary>
    Private m_MedicalNo As String = String.Empty
    Private m_MedicalNo2 As String = String.Empty
    Private m_MedicalNo3 As String = String.Empty
    Private m_PatientName As String = String.Empty
    Private m_KanaName As String = String.Empty
    Private m_AddingPoint As Integer
    Private m_UsedPoint As Integer
    ''' <summary>
    ''' PointBalance is stored independently of AddingPoint and UsedPoint and is never derived or
    ''' checked. For example, AddingPoint 10 and UsedPoint 3 may arrive with any balance the caller
    ''' passes.
    ''' </summary>
    Private m_PointBalance As Integer
    ''' <summary>
    ''' ExpireDate is kept as text, unlike the Date fields, and is stored exactly as supplied with
    ''' no parsing. It, NextVisitTitle and VisitTime have no initializer and stay Nothing until set.
    ''' </summary>
    Private m_ExpireDate As String
    Private m_VisitedDate As Date
    Private m_NextVisitTitle As String
    Private m_NextVisitDate As Date
    Private m_VisitTime As String
    Private m_Message1 As String = String.Empty
    Private m_Message2 As String = String.Empty
    Private m_Message3 As String = String.Empty
    Private m_Unlimited As Boolean
    ''' <summary>
    ''' WriteDeposit and WriteKanaName are stored beside Deposit and KanaName, and both values are
    ''' kept whatever the flag, so a False flag does not clear the value next to it.
    ''' </summary>
    Private m_WriteDeposit As Boolean
    Private m_Deposit As Decimal
    Private m_WriteKanaName As Boolean

    ''' <summary>
    ''' Leaves every field at its initializer or type default, for callers that assign properties
    ''' afterwards.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Arguments are positional, and their order differs from the field order: unlimited comes
    ''' second, and visittime sits between message1 and message2. A call that lines arguments up
    ''' with the property list will silently swap same-typed values such as message1 and visittime.
    ''' </summary>
    Public Sub New(ByVal startDate As Date, ByVal unlimited As Boolean, ByVal patientID As Integer, _
                    ByVal medicalNo As String, ByVal medicalNo2 As String, ByVal medicalNo3 As String, _
                    ByVal patientName As String, ByVal kanaName As String, _
                    ByVal addingPoint As Integer, ByVal usedPoint As Integer, _
                    ByVal pointBalance As Integer, ByVal expireDate As String, ByVal visitedDate As Date, _
                    ByVal nextVisitTitle As String, ByVal nextVisitDate As Date, _
                    ByVal message1 As String, ByVal visittime As String, _
                    ByVal message2 As String, ByVal message3 As String, _
                    ByVal writeDeposit As Boolean, ByVal deposit As Decimal, ByVal writeKanaName As Boolean)
        m_StartDate = startDate
        m_Unlimited = unlimited
        m_PatientID = patientID
        m_MedicalNo = medicalNo
        m_MedicalNo2 = medicalNo2
        m_MedicalNo3 = medicalNo3
        m_PatientName = patientName
        m_KanaName = kanaName
        m_AddingPoint = addingPoint
        m_UsedPoint = usedPoint
        m_PointBalance = pointBalance
        m_ExpireDate = expireDate
        m_VisitedDate = visitedDate
        m_NextVisitTitle = nextVisitTitle
        m_NextVisitDate = nextVisitDate
        m_VisitTime = visittime
        m_Message1 = message1
        m_Message2 = message2
        m_Message3 = message3
        m_WriteDeposit = writeDeposit
        m_Deposit = deposit
        m_WriteKanaName = writeKanaName
    End Sub

    Public Property StartDate() As Date
        Get
            Return m_StartDate
        End Get
        Set(ByVal value As Date)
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
            Return m_ExpireDate
        End Get
        Set(ByVal value As String)
            m_ExpireDate = value
        End Set
    End Property

    Public Property VisitedDate() As Date
        Get
            Return m_VisitedDate
        End Get
        Set(ByVal value As Date)
            m_VisitedDate = value
        End Set
    End Property

    Public Property NextVisitTitle() As String
        Get
            Return m_NextVisitTitle
        End Get
        Set(ByVal value As String)
            m_NextVisitTitle = value
        End Set
    End Property

    Public Property NextVisitDate() As Date
        Get
            Return m_NextVisitDate
        End Get
        Set(ByVal value As Date)
            m_NextVisitDate = value
        End Set
    End Property

    ''' <summary>
    ''' Visual Basic resolves identifiers without regard to case, so VB callers can reach this
    ''' property as VisitTime despite its capitalization.
    ''' </summary>
    Public Property VIsitTime() As String
        Get
            Return m_VisitTime
        End Get
        Set(ByVal value As String)
            m_VisitTime = value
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

    ''' <summary>
    ''' The amount is returned exactly as stored, with no rounding or scaling applied here.
    ''' </summary>
    Public Property Deposit() As Decimal
        Get
            Return m_Deposit
        End Get
        Set(ByVal value As Decimal)
            m_Deposit = value
        End Set
    End Property

    Public Property WriteKanaName() As Boolean
        Get
            Return m_WriteKanaName
        End Get
        Set(ByVal value As Boolean)
            m_WriteKanaName = value
        End Set
    End Property
End Class
