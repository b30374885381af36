' Declares three nested data holders with public fields and no behavior. DC_BanInfo keeps its
' measures as Decimal plus one Integer, DC_ZB_BANGUN keeps every column of its row as a String,
' and DcPlsSlot keeps numbered code fields as Strings. Moving values between DC_BanInfo and
' DC_ZB_BANGUN therefore means converting between numbers and text.
Imports TELLEVAN.DataBase
Public Class CZB
    
    ''' <summary>
    ''' Unset String fields are Nothing, while the Decimal and Integer fields start at 0, so an
    ''' unset measure reads as zero rather than as missing.
    ''' </summary>
    Class DC_BanInfo
        Public DeptCode As String
        Public DeptName As String
        Public BanHao As String
        Public XuHao As String
        Public BanChang As Decimal
        Public ZhouChang As Decimal
        Public ZhiJing As Decimal


        Public CHSize As Decimal
        Public GGSize As Decimal
        '版长 * 版周 - 广滚文字和logo面积
        Public YMYL As Decimal

        Public DTTHICKNESS As Decimal
        Public BGJG As Integer


        Public DKNJ As Decimal

    End Class

    ''' <summary>
    ''' Every field is a String, including those named *_size, so numeric values are held as text
    ''' and an unset one is Nothing rather than zero.
    ''' </summary>
    Public Class DC_ZB_BANGUN
        '装版行标识
        Public row_id As String
        '装版行标识
        Public zhuangban_row_id As String
        Public plan_sopfite_row_id As String
        Public work_order_no As String
        Public type As String
        Public order_no As String
        Public banhao As String
        Public xuhao As String
        Public banchang As String
        Public zhouchang As String
        Public zhijing As String
        Public chenghuo_size As String
        Public guanggun_size As String
        Public duban_area As String
        Public ymyl As String
        Public lilun_duhou As String
        Public shiji_duhou As String
    End Class

    
    ''' <summary>
    ''' Holds four BELT codes, five BANCHANG codes, five ZHIJING codes and single codes for coating
    ''' thickness, work order and two buffers, all Strings starting as Nothing.
    ''' </summary>
    Class DcPlsSlot

        '扁担号
        Public BELT1_CODE As String
        Public BELT2_CODE As String
        Public BELT3_CODE As String
        Public BELT4_CODE As String

        '芯轴号
        Public BANCHANG1_CODE As String
        Public BANCHANG2_CODE As String
        Public BANCHANG3_CODE As String
        Public BANCHANG4_CODE As String
        Public BANCHANG5_CODE As String

        '底径等数据
        Public ZHIJING1_CODE As String
        Public ZHIJING2_CODE As String
        Public ZHIJING3_CODE As String
        Public ZHIJING4_CODE As String
        Public ZHIJING5_CODE As String

        ''' <summary>
        ''' 镀铬厚度
        ''' </summary>
        ''' <remarks></remarks>
        Public COATING_THICK_CODE As String
        '工单号
        Public WORK_ORDER_NO_CODE As String

        '缓冲标识
        Public BUFFER4 As String

        '缓冲标识
        Public BUFFER20 As String
    End Class

End Class
