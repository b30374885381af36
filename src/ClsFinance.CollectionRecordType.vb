Option Explicit On
Imports Microsoft.VisualBasic

Imports TELLEVAN.DataBase
Partial Public Class ClsFinance

    ''' <summary>
    ''' Value type for one remittance record; being a Structure, assigning it or passing it ByVal
    ''' copies every field rather than sharing one instance.
    ''' </summary>
    Public Structure hkjl
        Dim id As Decimal                       '汇款记录
        Dim banhao As String                    '汇款记录
        Dim hkid As Decimal                     '客户id
        Dim rq As Date                          '汇款记录
        Dim kh As String                        '汇款记录
        Dim je As Decimal                       '汇款记录
        Dim fs As String                        '汇款记录
        Dim ywy As String                       '汇款记录
        ''' <summary>
        ''' cx is the revocation flag and cxrq its separate date; unset Date fields hold
        ''' Date.MinValue.
        ''' </summary>
        Dim cx As Boolean                       '核算撤销
        Dim cxrq As Date                        '核算撤销日期
        Dim dzrq As Date                        '对账日期
    End Structure

End Class
