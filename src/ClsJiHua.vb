' Builds a production schedule for one job by chaining department lead times from a start date and
' writing each finish date as a string into a struBanJh. The comma-separated route in glc decides
' which departments run and in what order. Each department's hours apply as they are or, when an
' end date is given, are scaled so all steps together fill the span between the two dates. Each
' step's end, passed through getDayCjjh and AutoCjjh, becomes the next step's start. When plc
' names 制作部, a second chain schedules 图像 and 电分 inside the 制作部 window.
Imports TELLEVAN.DataBase
Imports TELLEVAN.DataBase.Tools
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.Remoting
Imports System.EventArgs
Imports TELLEVAN.CommonClass.ClsEmployee
Imports TELLEVAN.CommonClass.ClsBan
Partial Public Class ClsJiHua
    Private strSql As String
    Private ds As DataSet
    Private dt As DataTable
    Private drow As DataRow

    Public Sub New()

    End Sub


    ''' <summary>
    ''' 清空计划数据
    ''' </summary>
    Public Sub clearjh(ByRef jh As struBanJh)
        jh.zzbjh = ""
        jh.lkjh = ""
        jh.jjjh = ""
        jh.dtjh = ""
        jh.gdjh = ""
        jh.dljh = ""
        jh.wyjh = ""
        jh.zjjh = ""
        jh.gjjh = ""
        jh.ddjh = ""
        jh.hgjh = ""
        jh.dfjh = ""
        jh.txjh = ""
    End Sub
    ''' <summary>
    ''' jh is updated in place; banhao is not read here.
    ''' </summary>
    Public Sub getJh1(banhao As String, glc As String, plc As String, jgrqi As String, yfrqi As String, ByRef jh As struBanJh)
        Dim ygsj As Double
        Dim totalHours As Integer = 0
        Dim i As Integer
        Dim yg() As ClsEmployee
        Dim xh() As String
        Dim stepEnd As Date

        If glc Is Nothing Then
            glc = ""
        End If
        If plc Is Nothing Then
            plc = ""
        End If

        ' Full-width commas count as separators too, so mixed input splits the same way.
        glc = glc.Replace("，", ",")
        xh = glc.Split(",")
        ReDim yg(xh.Length - 1)
        For i = 0 To xh.Length - 1
            If xh(i) = "机加" Then
                xh(i) = "机加工"
            End If
            yg(i) = getBumenByNumI(xh(i))
            If Not yg(i) Is Nothing Then
                ' totalHours sums only departments that were found, and it is the divisor for the
                ' proportional split below.
                totalHours = totalHours + GetNum(yg(i).jiagongAge)

            End If
        Next
        ' The first department starts at jgrqi, which must parse as a date or CDate throws.
        stepEnd = CDate(jgrqi)

        '获取制作部计划
        For i = 0 To yg.Length - 1
            ' Without yfrqi each department keeps its own hours. A department that is not found
            ' leaves ygsj at its previous value, but it is skipped below.
            If yfrqi = "" Then
                If Not yg(i) Is Nothing Then
                    ygsj = GetNum(yg(i).jiagongAge)
                End If
            Else
                If Not yg(i) Is Nothing Then
                    ' Example: jgrqi to yfrqi spans 48 hours and route hours total 12, so a 3-hour
                    ' department gets 48 / 12 * 3 = 12 hours.
                    ygsj = DateDiff(DateInterval.Hour, CDate(jgrqi), CDate(yfrqi)) / totalHours * GetNum(yg(i).jiagongAge)
                Else
                    ygsj = 0
                End If
            End If
            If Not yg(i) Is Nothing Then
                ' Like matches with * wildcards on the department name. The checks are separate
                ' Ifs, not ElseIf, so a name matching two patterns would advance stepEnd twice.
                If yg(i).departmentName Like "*生产工艺部*" Then

                    Dim myDate As Date = stepEnd.AddHours(ygsj)
                    Dim sj As Date() = getDayCjjh(myDate, "生产工艺部", Nothing)
                    ' stepEnd takes AutoCjjh's result rather than myDate, so the next department
                    ' starts from that returned date.
                    stepEnd = AutoCjjh(sj, 0, myDate)
                    ' The Date is converted implicitly to a string in the current culture's
                    ' format, and later CDate calls parse it back.
                    jh.gjjh = stepEnd
                End If

                If yg(i).departmentName Like "*料库*" Then

                    Dim myDate As Date = stepEnd.AddHours(ygsj)
                    Dim sj As Date() = getDayCjjh(myDate, "料库", Nothing)
                    stepEnd = AutoCjjh(sj, 0, myDate)
                    jh.lkjh = stepEnd
                End If
                If yg(i).departmentName Like "*机加*" Then

                    Dim myDate As Date = stepEnd.AddHours(ygsj)
                    Dim sj As Date() = getDayCjjh(myDate, "机加工", Nothing)
                    stepEnd = AutoCjjh(sj, 0, myDate)
                    jh.jjjh = stepEnd
                End If

                If yg(i).departmentName Like "*镀铜*" Then

                    Dim myDate As Date = stepEnd.AddHours(ygsj)
                    Dim sj As Date() = getDayCjjh(myDate, "镀铜", Nothing)
                    stepEnd = AutoCjjh(sj, 0, myDate)
                    jh.dtjh = stepEnd
                    ' When plc names 制作部, its handover and finish dates equal the 镀铜 date; a
                    ' non-empty plc without 制作部 clears them.
                    If plc Like "*制作部*" Then
                        jh.hgjh = jh.dtjh
                        jh.zzbjh = jh.dtjh
                    End If
                    If Not plc Like "*制作部*" And plc <> "" Then
                        jh.hgjh = ""
                        jh.zzbjh = ""
                    End If
                End If
                If yg(i).departmentName Like "*电雕*" Then

                    Dim myDate As Date = stepEnd.AddHours(ygsj)
                    Dim sj As Date() = getDayCjjh(myDate, "电雕", Nothing)
                    stepEnd = AutoCjjh(sj, 0, myDate)
                    jh.ddjh = stepEnd
                End If
                If yg(i).departmentName Like "*光雕*" Then

                    Dim myDate As Date = stepEnd.AddHours(ygsj)
                    Dim sj As Date() = getDayCjjh(myDate, "光雕", Nothing)
                    stepEnd = AutoCjjh(sj, 0, myDate)
                    jh.gdjh = stepEnd
                End If
                If yg(i).departmentName Like "*镀铬*" Then

                    Dim myDate As Date = stepEnd.AddHours(ygsj)
                    Dim sj As Date() = getDayCjjh(myDate, "镀铬", Nothing)
                    stepEnd = AutoCjjh(sj, 0, myDate)
                    jh.dljh = stepEnd
                End If
                If yg(i).departmentName Like "*凹样*" Then

                    Dim myDate As Date = stepEnd.AddHours(ygsj)
                    Dim sj As Date() = getDayCjjh(myDate, "凹样", Nothing)
                    stepEnd = AutoCjjh(sj, 0, myDate)
                    jh.wyjh = stepEnd
                End If
                If yg(i).departmentName Like "*总检*" Then

                    Dim myDate As Date = stepEnd.AddHours(ygsj)
                    Dim sj As Date() = getDayCjjh(myDate, "总检", Nothing)
                    stepEnd = AutoCjjh(sj, 0, myDate)
                    jh.zjjh = stepEnd
                End If
            End If
        Next

        If plc Like "*制作部*" Then


            Dim zzbStart As String

            ' The 制作部 window begins at the 生产工艺部 date if one was set in this call or beforehand,
            ' else at jgrqi.
            If jh.gjjh <> "" Then
                zzbStart = jh.gjjh
            Else
                zzbStart = jgrqi
            End If
            ' This matches 镀铜 anywhere in the normalized route string. Otherwise the window end is
            ' its start plus 制作部's own hours, and it stays empty if 制作部 is not found.
            If glc Like "*镀铜*" Then
                jh.hgjh = jh.dtjh
                jh.zzbjh = jh.dtjh
            Else
                Dim yg_制作 As ClsEmployee = getBumenByNumI("制作部")
                If Not yg_制作 Is Nothing Then
                    jh.hgjh = CDate(zzbStart).AddHours(GetNum(yg_制作.jiagongAge))
                    jh.zzbjh = CDate(zzbStart).AddHours(GetNum(yg_制作.jiagongAge))
                End If
            End If
            ' 画稿 is looked up and its hours count toward totalHours, but no branch below writes a
            ' date for it, so it only shrinks the share of the other two.
            Dim zz(2) As ClsEmployee
            Dim name(2) As String
            name(0) = "图像"
            name(1) = "电分"
            name(2) = "画稿"

            totalHours = 0
            ' stepEnd restarts at the window start. 图像 comes first in name, so 电分 begins where 图像
            ' ended.
            stepEnd = CDate(zzbStart)
            For i = 0 To name.Length - 1
                zz(i) = getBumenByNumI(name(i))
                If Not zz(i) Is Nothing Then
                    totalHours = totalHours + GetNum(zz(i).jiagongAge)
                End If
            Next

            For i = 0 To zz.Length - 1
                If jh.zzbjh = "" Then
                    If Not zz(i) Is Nothing Then
                        ygsj = GetNum(zz(i).jiagongAge)
                    End If
                Else
                    If Not zz(i) Is Nothing Then
                        ' Example: a 24-hour window with totals of 6 and 图像 at 2 gives 图像 24 / 6 *
                        ' 2 = 8 hours.
                        ygsj = DateDiff(DateInterval.Hour, CDate(zzbStart), CDate(jh.zzbjh)) / totalHours * GetNum(zz(i).jiagongAge)
                    Else
                        ygsj = 0
                    End If
                End If
                If Not zz(i) Is Nothing Then
                    If zz(i).departmentName Like "*电分*" Then

                        Dim myDate As Date = stepEnd.AddHours(ygsj)
                        Dim sj As Date() = getDayCjjh(myDate, "电分", Nothing)
                        stepEnd = AutoCjjh(sj, 0, myDate)
                        jh.dfjh = stepEnd
                    End If


                    If zz(i).departmentName Like "*图像*" Then

                        Dim myDate As Date = stepEnd.AddHours(ygsj)
                        Dim sj As Date() = getDayCjjh(myDate, "图像", Nothing)
                        stepEnd = AutoCjjh(sj, 0, myDate)
                        jh.txjh = stepEnd
                    End If

                End If
            Next
        End If
        ' This runs even when the second phase was skipped, so a non-empty plc without 制作部 ends
        ' with empty hgjh and zzbjh, while an empty plc leaves them as set.
        If Not plc Like "*制作部*" And plc <> "" Then
            jh.hgjh = ""
            jh.zzbjh = ""
        End If
    End Sub
End Class
