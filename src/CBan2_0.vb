''' <summary>
''' Holds one record as public fields with no methods or checks of its own, so callers fill and read
''' it directly. Scalar fields start as "", 0 or False, but every array field (SeXu, zhibanziliao,
''' pbcx_color, the Detail arrays, dy, chicun) and gdDetail start as Nothing until a caller assigns
''' them. Several Integer counts sit beside an array (pzs/pzsDetail, dycx/dycxDetail, xd/xdDetail,
''' qmkx/qmkxDetail, zmkx/zmkxDetail, hmkx/hmkxDetail, jcx/jcxDetail), and nothing keeps a count
''' equal to its array's length. The smaller classes below are the element types of those arrays.
''' </summary>
Public Class CBan2_0
    Public Operate As Integer = 0
    Public djTime As String = ""
    Public hetongbh As String = ""
    Public khBanhao As String = ""
    Public khming As String = ""
    Public KHID As Double = 0
    Public lianxiren As String = ""
    Public dianhua As String = ""
    Public ywy As String = ""
    Public ywybh As String = ""
    Public guilei As String = ""
    ''' <summary>
    ''' The name/code pairs do not share one code type: guileiCode is Integer, fenleiCode and
    ''' banleiCode are String, and yinshualbcode and xilieLbcode are Double, so a code read from
    ''' elsewhere must be converted to each field's own type.
    ''' </summary>
    Public guileiCode As Integer = 0
    Public yuanbanhao As String = ""
    Public gbjc As String = ""
    Public JieYong As Boolean = False
    Public JieYongBH As String = ""
    Public fenlei As String = ""
    Public fenleiCode As String = ""
    Public banlei As String = ""
    Public banleiCode As String = ""
    Public shouzf As String = ""
    Public banhao As String = ""
    Public pming As String = ""
    Public zhshu As Integer = 0
    Public seshu As Integer = 0
    ''' <summary>
    ''' The field has the same name as its element type SeXu; it is Nothing until assigned, so test
    ''' for Nothing before reading Length or looping over it.
    ''' </summary>
    Public SeXu() As SeXu
    Public yinshufs As String = ""
    Public dsNote As String = ""
    Public qsys As String = ""
    Public qsyscode As String = ""
    Public chengyinwu As String = ""
    Public chengyinwubh As Double = 0
    Public chengyinwukd As Double = 0
    Public chengyinwuhd As Double = 0
    Public youme As String = ""
    Public yinshualb As String = ""
    Public yinshualbcode As Double = 0
    Public daixing As String = ""
    Public daixingbh As Double = 0
    Public daixingFile As String = ""
    Public xilieLb As String = ""
    Public xilieLbcode As Double = 0
    Public xllZbh As String = ""
    Public shejilx As String = ""
    Public shejilxcode As Double = 0
    Public shejiren As String = ""
    Public shejirenbh As String = ""
    Public shejiName As String = ""
    Public zuogaofangshi As String = ""
    Public zuogaofangshicode As Double = 0
    Public miaotu As Boolean = False
    Public chase As Boolean = False
    Public zuotufangshi As String = ""
    Public zuotufangshicode As Double = 0
    Public dianfenzhuiyang As Boolean = False
    Public manbanbai As Integer = 0
    Public manbanbaiFile As String = ""
    Public kanyang As Integer = 0
    Public tiaomabh As String = ""
    Public zhenghao As String = ""
    ''' <summary>
    ''' zhibanziliao stays Nothing when no ziliao entries are given; loops over it must guard for
    ''' Nothing.
    ''' </summary>
    Public zhibanziliao() As ziliao
    Public fileFormat As String = ""
    Public fileFormatcode As Double = 0
    Public fileUseSoft As String = ""
    Public fileUseSoftcode As Double = 0
    Public zuogaoyq As String = ""
    Public diaokeyq As String = ""
    Public dayangyq As String = ""
    ''' <summary>
    ''' The _hx and _zx fields come in pairs. dygg_hx and dygg_zx are Double, while bmpl_hx and
    ''' bmpl_zx are Integer, so fractional values cut off only on the bmpl pair.
    ''' </summary>
    Public dygg_hx As Double = 0
    Public dygg_zx As Double = 0
    Public bmpl_hx As Integer = 0
    Public bmpl_zx As Integer = 0
    Public bmpl_zc As Double = 0
    Public pbcx_Left As Double = 0
    Public pbcx_Right As Double = 0
    Public pbcx_color() As cxcolor
    ''' <summary>
    ''' pzs is a separate count from pzsDetail. Code that walks the details should use the array's
    ''' bounds, because the two can differ, for example when pzs is 3 and pzsDetail holds 2 items.
    ''' </summary>
    Public pzs As Integer = 0
    Public pzsDetail() As pzsDetail
    Public dycx As Integer = 0
    Public dycxDetail() As cxDetail
    Public pbcw As Integer = 0
    Public wfjz As Integer = 0
    Public pbcwzhouxiang() As pbcwzhouxiang
    Public pbcwhengxiang() As pbcwhengxiang
    Public xd As Integer = 0
    Public xdDetail() As xdDetail
    Public qmkx As Integer = 0
    Public qmkxDetail() As mkxDetail
    Public zmkx As Integer = 0
    Public zmkxDetail() As mkxDetail
    Public hmkx As Integer = 0
    Public hmkxDetail() As mkxDetail
    Public jcx As Integer = 0
    Public jcxDetail() As jcxDetail
    Public gd As Integer = 0
    ''' <summary>
    ''' gdDetail is the only single-object detail here, and it is explicitly Nothing. Reading a
    ''' member such as gdDetail.width before assigning a new gdDetail raises a
    ''' NullReferenceException, even when gd is nonzero.
    ''' </summary>
    Public gdDetail As gdDetail = Nothing
    Public zhangli As Double = 0
    Public fenduan As Double = 0
    Public zhangliqujian As String = ""
    Public diaokekuandu As Double = 0
    Public libian As Double = 0
    Public PaiBanTu As String = ""
    Public dy() As dy
    ''' <summary>
    ''' tsdy is an Integer set apart from its four Double geometry fields. These fields keep their
    ''' values whatever tsdy holds, so readers decide from tsdy whether to use them.
    ''' </summary>
    Public tsdy As Integer = 0
    Public tsdy_x As Double = 0
    Public tsdy_y As Double = 0
    Public tsdy_w As Double = 0
    Public tsdy_h As Double = 0
    Public bchang As Double = 0
    Public zhchang As Double = 0
    Public dizeng As Double = 0
    Public gunzs As Integer = 0
    Public zhijing As Double = 0
    Public chicun() As chicun
    Public xinliao_zs As Integer = 0
    Public xinliao_gbh As Double = 0
    Public xinliao_gg As Boolean = False
    Public yuangun_zs As Integer = 0
    Public yuangun_xh As String = ""
    Public yuangun_wz As String = ""
    Public zidailiao_zs As Integer = 0
    Public zidailiao_bs As String = ""
    Public zidailiao_wz As String = ""
    Public dutou_waijing As Double = 0
    Public dutou_neijing As Double = 0
    Public dutou_houdu As Double = 0
    Public dutou_xiedu As Double = 0
    Public jc As String = ""
    Public jccode As Integer = 0
    Public jcheight As Double = 0
    Public jcWidth As Double = 0
    Public jcsj As Boolean = False
    Public jcdz As Boolean = False
    Public jcdy As Boolean = False
    Public jczj As Boolean = False
    Public dongpinghengyq As String = ""
    Public banleibie As String = ""
    Public banleibiecode As Double = 0
    Public tuzhihao As String = ""
    Public tuzhi As String = ""
    Public jijiayq As String = ""
    Public dutongyq As String = ""
    Public dugeyq As String = ""
    Public jgrqi As String = ""
    Public jiaohuofs As String = ""
    Public jiaohuofscode As Integer = 0
    Public yfrqi As String = ""
    Public fabanyq As String = ""
    Public user As String = ""
End Class
''' <summary>
''' Unlike CBan2_0, this class has no initializers, so its String fields start as Nothing rather
''' than "", and a call such as name.Length on a fresh instance throws.
''' </summary>
Public Class ziliao
    Public id As Integer
    Public name As String
    Public num As Double
    Public unit As String
    Public unitName As String
End Class
''' <summary>
''' This is the element type of CBan2_0.SeXu. Every String field starts as Nothing, and the numeric
''' fields start at 0.
''' </summary>
Public Class SeXu
    Public sexu As String
    Public yanse As String
    Public yansecode As String
    Public xh As String
    Public bs As String
    Public ddgy As String
    Public ddgycode As Integer
    Public gd As Integer
    Public dksd As Double
    Public yinshuafsh As String
    Public yinshuafshcode As Integer
    Public gybh As String
    Public hxsf As Double
End Class
''' <summary>
''' A name paired with an on/off status. It is used both by CBan2_0.pbcx_color and by
''' gdDetail.color.
''' </summary>
Public Class cxcolor
    Public name As String
    Public status As Boolean
End Class
Public Class pzsDetail
    Public name As String
    Public heng As Double
    Public gao As Double
    Public pailie As Integer
End Class
''' <summary>
''' num holds a cxnum reference, and no instance is created here. After New cxDetail, reading
''' num.num1 throws until a caller assigns num = New cxnum.
''' </summary>
Public Class cxDetail
    Public weizhi As String
    Public num As cxnum
    Public color As String
End Class
''' <summary>
''' Three numbered values and a plain num are stored side by side. Nothing here derives num from
''' num1 to num3, so whoever fills the object must set each one.
''' </summary>
Public Class cxnum
    Public num1 As Double
    Public num2 As Double
    Public num3 As Double
    Public num As Double
End Class
Public Class chicun
    Public xh As String
    Public yanse As String
    Public yansecode As String
    Public llcc As Double
    Public chcc As Double
End Class
''' <summary>
''' weizhi is an Integer here but a String in pbcwhengxiang and xdDetail, so the two axis arrays
''' cannot share one element type or parsing routine.
''' </summary>
Public Class pbcwzhouxiang
    Public weizhi As Integer
    Public num As Double
End Class
Public Class pbcwhengxiang
    Public weizhi As String
    Public num As Double
End Class
Public Class xdDetail
    Public weizhi As String
    Public num As Double
End Class
''' <summary>
''' Square brackets let the field be named after the Type keyword. MarkType (Double) and [Type]
''' (String) are separate fields that are not kept in step. The same class serves the qmkx, zmkx and
''' hmkx detail arrays of CBan2_0.
''' </summary>
Public Class mkxDetail
    Public name As String
    Public index As Integer
    Public MarkType As Double
    Public [Type] As String
    Public width As Double
    Public height As Double
    Public posX As Double
    Public posY As Double
    Public markP As Integer
    Public juzuo As Double
    Public juyou As Double
    Public bsposX As Double
    Public bsposY As Double
    Public bstext As String
    Public bstextZ As Integer
    Public bstextB As Integer
    Public bstextJ As Integer
    Public bsChD As Integer
    Public bstextN As String
    Public bsZiTi As String
    Public bsZiHao As String
    Public bsColorCode As String
    Public SZshizi As Integer
    Public SZwidth As Double
    Public SZheight As Double
    Public SZheng As Double
    Public SZzong As Double
    Public SZColorCode As String
    Public SZJuZhong As Integer
    Public SZJuZuo As Double
    Public SZPositionY As Double
    Public SeBiao As Double
    Public SeBiaoX As Double
    Public SeBiaoY As Double
End Class
''' <summary>
''' Element type of CBan2_0.jcxDetail. JCXType is an Integer, unlike the paired Double/String type
''' fields in mkxDetail.
''' </summary>
Public Class jcxDetail
    Public name As String
    Public index As Integer
    Public JCXType As Integer
    Public width As Double
    Public posX As Double
    Public posY As Double
    Public color As String
    Public tuobai As Boolean
    Public wangc As Integer
    Public markP As Integer
    Public juzuo As Double
    Public juyou As Double
    Public bsposX As Double
    Public bsposY As Double
    Public bstextSZ As Integer
    Public bstextWidth As Double
    Public bstextHeight As Double
    Public bstextHeng As Double
    Public bstextZong As Double
    Public bstextLeft As Double
    Public bstextTop As Double
    Public bstextRight As Double
    Public bstextBottom As Double
    Public bstextColor As String
End Class
Public Class gdDetail
    Public width As Double
    Public height As Double
    ''' <summary>
    ''' color and gdcx start as Nothing. cx is a separate count that is not tied to gdcx's length.
    ''' </summary>
    Public color() As cxcolor
    Public zx As Boolean '左下
    Public yx As Boolean '右下 
    Public zs As Boolean '左上
    Public ys As Boolean '右上
    Public py As Integer '排列
    Public all As Boolean '正反刚底
    Public posX As Double
    Public posY As Double
    Public tuobai As Boolean
    Public cx As Integer '刚底槽线
    Public gdcx() As cxDetail
End Class
''' <summary>
''' Element type of CBan2_0.dy. The Integer flag fields take the values listed in their comments,
''' but nothing stops other values, so readers should treat an unexpected value explicitly.
''' </summary>
Public Class dy
    Public unitX As Double
    Public unitY As Double
    Public arrow As Integer '0左对齐，1右对齐，2中对齐
    Public zb As Integer '0不转倍，1转倍
    Public breedId As Integer
    Public breedName As String
    Public breedFold As Integer
    ''' <summary>
    ''' left, top, width and height are stored independently of unitX and unitY. No field here is
    ''' computed from the others.
    ''' </summary>
    Public left As Double
    Public top As Double
    Public width As Double
    Public height As Double
    Public id As String
    Public Mirror As Integer '0不镜像，1镜像
    Public standard As Integer '0非标准，1标准
End Class
''' <summary>
''' Every field here is a String that starts as "". This includes qmkx, zmkx and hmkx, which are
''' Integer counts in CBan2_0, so copying between the two classes needs explicit conversion, and
''' parsing "" to Integer fails.
''' </summary>
Public Class BanBase
    Public banhao As String = ""
    Public bglb As String = ""
    Public ysys As String = ""
    Public cyw As String = ""
    Public zdlx As String = ""
    Public zdlxFile As String = ""
    Public sjr As String = ""
    Public wjgs As String = ""
    Public cxbb As String = ""
    Public qmkx As String = ""
    Public zmkx As String = ""
    Public hmkx As String = ""
    Public tz As String = ""
    Public tzdetail As String = ""
    Public help As String = ""
    Public dkgy As String = ""
    Public ysfs As String = ""
    Public yijian As String = ""
    Public MRysys As String = ""
    Public sjName As String = ""
End Class
