''' <summary>
''' Carries, as event data, the values for writing a point card: patient identifiers and names,
''' point figures, visit dates, three message lines, a deposit amount and several flags. Each value
''' sits in a private field behind a plain read-write property. An instance is either built empty
''' and filled through setters, or built in one call through the full constructor. Neither path
''' checks or derives any value. Handlers receive the same object reference, so any property a
''' handler sets is seen by the code that raised the event.
''' </summary>
Public Class WritePointCardNoPointEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' With the parameterless constructor, the dates, point counts, flags and Deposit start at
    ''' their type defaults: DateTime.MinValue, zero or False.
    ''' </summary>
    Private m_StartDate As DateTime
    Private m_PatientID As Integer
    ''' <summary>
    ''' The three medical number strings, the two name strings and the three message strings start
    ''' as empty strings, while ExpireDate and NextVisitTitle start as Nothing.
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
    ''' The expiry is kept as text rather than as a DateTime, so its format is whatever the caller
    ''' supplies, and nothing here parses it.
    ''' </summary>
    Private m_ExpireDate As String
    Private m_VisitedDate As DateTime
    Private m_NextVisitTitle As String
    Private m_NextVisitDate As DateTime
    Private m_Message1 As String = String.Empty
    Private m_Message2 As String = String.Empty
    Private m_Message3 As String = String.Empty
    Private m_Unlimited As Boolean
    Private m_WriteDeposit As Boolean
    Private m_Deposit As Decimal
    Private m_WriteKanaName As Boolean

    ''' <summary>
    ''' Leaves every field at its initializer or type default, for callers that set the properties
    ''' one by one.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Arguments are positional and their order differs from the property order, with unlimited
    ''' second and the deposit and kana flags at the end, so callers must follow this signature
    ''' exactly.
    ''' </summary>
    Public Sub New(ByVal startDate As DateTime, ByVal unlimited As Boolean, _
        ByVal patientID As Integer, ByVal medicalNo As String, _
        ByVal medicalNo2 As String, ByVal medicalNo3 As String, _
        ByVal patientName As String, ByVal kanaName As String, _
        ByVal addingPoint As Integer, _
        ByVal usedPoint As Integer, _
        ByVal pointBalance As Integer, ByVal expireDate As String, _
        ByVal visitedDate As DateTime, ByVal nextVisitTitle As String, _
        ByVal nextVisitDate As DateTime, _
        ByVal message1 As String, ByVal message2 As String, _
        ByVal message3 As String, _
        ByVal writeDeposit As Boolean, ByVal deposit As Decimal, _
        ByVal writeKanaName As Boolean)

        m_StartDate = startDate
        m_Unlimited = unlimited
        m_PatientID = patientID
        ' A Nothing argument overwrites the empty-string initializer, so MedicalNo and the other
        ' initialized strings can be Nothing after this constructor runs.
        m_MedicalNo = medicalNo
        m_MedicalNo2 = medicalNo2
        m_MedicalNo3 = medicalNo3
        m_PatientName = patientName
        m_KanaName = kanaName
        m_AddingPoint = addingPoint
        m_UsedPoint = usedPoint
        ' The balance is stored exactly as given and is not computed from AddingPoint and
        ' UsedPoint, so values such as 100, 30 and 50 are accepted together unchanged.
        m_PointBalance = pointBalance
        m_ExpireDate = expireDate
        m_VisitedDate = visitedDate
        m_NextVisitTitle = nextVisitTitle
        m_NextVisitDate = nextVisitDate
        m_Message1 = message1
        m_Message2 = message2
        m_Message3 = message3
        ' WriteDeposit and Deposit are assigned independently, so the amount is kept even when the
        ' flag is False.
        m_WriteDeposit = writeDeposit
        m_Deposit = deposit
        m_WriteKanaName = writeKanaName

    End Sub

    Public Property StartDate() As DateTime
        Get
            Return m_StartDate
        End Get
        Set(ByVal value As DateTime)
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

    ''' <summary>
    ''' The setter accepts any Integer, negatives included, because no range is checked here.
    ''' </summary>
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
            Return m_NextVisitTitle
        End Get
        Set(ByVal value As String)
            m_NextVisitTitle = value
        End Set
    End Property

    Public Property NextVisitDate() As DateTime
        Get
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
    ''' <summary>
    ''' Decimal holds the amount without binary floating-point rounding, so a value such as 0.1 is
    ''' stored exactly.
    ''' </summary>
    Public Property Deposit() As Decimal
        Get
            Return m_Deposit
        End Get
        Set(ByVal value As Decimal)
            m_Deposit = value
        End Set
    End Property

    ''' <summary>
    ''' Like WriteDeposit, this flag is stored beside the value it refers to, and nothing in this
    ''' class ties the flag to KanaName.
    ''' </summary>
    Public Property WriteKanaName() As Boolean
        Get
            Return m_WriteKanaName
        End Get
        Set(ByVal value As Boolean)
            m_WriteKanaName = value
        End Set
    End Property

End Class
