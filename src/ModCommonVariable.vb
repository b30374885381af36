' Holds process-wide state: the server address, the DataBase handles (g_Data serves the queries
' elsewhere), company name, the signed-in user's identity, level, roles and form preferences, and
' the culture name.
Imports System
Imports TELLEVAN.DataBase

Public Module ModCommonVariable

    Public g_LanServerIP As String
    '记录着当前本地登录的用户，不再随时访问公用服务器了

    Public g_Data As DataBase.DataBase
    Public g_DataStore As DataBase.DataBase
    Public g_CompanyFullName As String

    Public g_CurrentUserID As Integer
    Public g_CurrentUserName As String
    Public g_CurrentUserPwd As String
    Public g_CurrentUserLevel As String
    Public g_CurrentUserType As Integer
    Public g_CurrentPersonID As String
    Public g_CurrentPersonDept As String


    Public g_AllowUpgrading As Boolean

    Public g_CurrentUserRoles_Using As String = "0"
    Public g_CurrentUserDefaultForm As String = ""
    Public g_CurrentUserDefaultWindowState As Integer = 0

    ''' <summary>
    ''' getBanlei3 compares this with "zh-CN"; any other value makes it read a category column named
    ''' after the culture.
    ''' </summary>
    Public g_CurrentCultureName As String = "zh-CN"


End Module
