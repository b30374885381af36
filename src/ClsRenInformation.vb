''' <summary>
''' Carries a set of text values and three Single values as plain properties, each reading and
''' writing its own private field with no checks or side effects. Nothing is computed or loaded
''' here: the strings stay Nothing and the Singles stay 0 until a caller sets them.
''' </summary>
Public Class ClsRenInformation
    Private renyuanNum As String
    Private renyuanName As String
    Private renyuanTelephone As String
    Private blongedBuMenNum As String
    Private blongedBuMenName As String
    Private zhiwu As String
    Private renyuanZhuangTai As String
    ''' <summary>
    ''' gwNum stores this field and employeegangweiNum stores gangweiNum, so setting one property
    ''' leaves the other unchanged.
    ''' </summary>
    Private renyuangwNum As String
    Private gangwei As String
    ''' <summary>
    ''' companyJishu, employeeJishu and basicSalary are Single, so their values keep only about
    ''' seven significant digits.
    ''' </summary>
    Private gongsiJishu As Single
    Private renyuanJishu As Single
    Private jibengongzi As Single
    Private gangweiNum As String
    Public Sub New()

    End Sub
    Public Property employeeNum() As String
        Get
            employeeNum = renyuanNum
        End Get
        Set(ByVal Value As String)
            renyuanNum = Value
        End Set
    End Property
    Public Property employeeName() As String
        Get
            employeeName = renyuanName
        End Get
        Set(ByVal Value As String)
            renyuanName = Value
        End Set
    End Property
    Public Property employeeTelephone() As String
        Get
            employeeTelephone = renyuanTelephone
        End Get
        Set(ByVal Value As String)
            renyuanTelephone = Value
        End Set
    End Property
    Public Property bumenNum() As String
        Get
            bumenNum = blongedBuMenNum
        End Get
        Set(ByVal Value As String)
            blongedBuMenNum = Value
        End Set
    End Property
    Public Property bumenName() As String
        Get
            bumenName = blongedBuMenName
        End Get
        Set(ByVal Value As String)
            blongedBuMenName = Value
        End Set
    End Property
    Public Property employeeZhiWu() As String
        Get
            employeeZhiWu = zhiwu
        End Get
        Set(ByVal Value As String)
            zhiwu = Value
        End Set
    End Property
    Public Property employeeState() As String
        Get
            employeeState = renyuanZhuangTai
        End Get
        Set(ByVal Value As String)
            renyuanZhuangTai = Value
        End Set
    End Property
    Public Property gwNum() As String
        Get
            gwNum = renyuangwNum
        End Get
        Set(ByVal Value As String)
            renyuangwNum = Value
        End Set
    End Property
    Public Property employeegangwei() As String
        Get
            employeegangwei = gangwei
        End Get
        Set(ByVal Value As String)
            gangwei = Value
        End Set
    End Property
    Public Property employeegangweiNum() As String
        Get
            employeegangweiNum = gangweiNum
        End Get
        Set(ByVal Value As String)
            gangweiNum = Value
        End Set
    End Property
    ''' <summary>
    ''' Get and Set map straight onto gongsiJishu; no rounding or range check is applied.
    ''' </summary>
    Public Property companyJishu() As Single
        Get
            companyJishu = gongsiJishu
        End Get
        Set(ByVal value As Single)
            gongsiJishu = value
        End Set
    End Property
    Public Property employeeJishu() As Single
        Get
            employeeJishu = renyuanJishu
        End Get
        Set(ByVal Value As Single)
            renyuanJishu = Value
        End Set
    End Property
    Public Property basicSalary() As Single
        Get
            basicSalary = jibengongzi
        End Get
        Set(ByVal Value As Single)
            jibengongzi = Value
        End Set
    End Property
End Class
