''' <summary>
''' Holds one department's record as string properties, including its own number and its parent's
''' number, so records can be linked into a hierarchy. Each property only reads and writes one
''' private backing field declared near the end of the class, with no checks or conversion, so any
''' string, including Nothing, is kept as given.
''' </summary>
Public Class ClsCheJianInfo
    Public Property departmentNum() As String
        Get
            Return chejianNum
        End Get
        Set(ByVal Value As String)
            chejianNum = Value
        End Set
    End Property

    Public Property departmentName() As String
        Get
            Return chejianName
        End Get
        Set(ByVal Value As String)
            chejianName = Value
        End Set
    End Property

    Public Property departmentParentNum() As String
        Get
            Return parentNum
        End Get
        Set(ByVal Value As String)
            parentNum = Value
        End Set
    End Property
    Public Property feeType() As String
        Get
            Return Me.feiyongType
        End Get
        Set(ByVal Value As String)
            feiyongType = Value
        End Set 'set
    End Property
    Public Property solidNum() As String
        Get
            Return Me.dingyuan
        End Get
        Set(ByVal Value As String)
            dingyuan = Value
        End Set 'set

    End Property
    Public Property workAbility() As String
        Get
            Return Me.gongzuoAbility
        End Get
        Set(ByVal Value As String)
            gongzuoAbility = Value
        End Set 'set

    End Property
    Public Property jiagongAge() As String
        Get
            Return Me.jiagongZhouQi
        End Get
        Set(ByVal Value As String)
            jiagongZhouQi = Value
        End Set 'set

    End Property
    Public Property fangongAge() As String
        Get
            Return Me.fangongZhouQi
        End Get
        Set(ByVal Value As String)
            fangongZhouQi = Value
        End Set 'set

    End Property
    ''' <summary>
    ''' These backing fields are touched only by the matching properties above.
    ''' </summary>
    Private chejianNum As String
    Private chejianName As String
    Private parentNum As String

    Private feiyongType As String
    Private dingyuan As String
    Private gongzuoAbility As String
    Private jiagongZhouQi As String
    Private fangongZhouQi As String

    ''' <summary>
    ''' The constructor sets nothing, so a new instance has every field Nothing until assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub 'New

End Class
