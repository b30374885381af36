Imports System.Security.Cryptography
Imports System.IO
Imports TELLEVAN.DataBase
Imports System.Text
Public Module ModWBZZB

    ''' <summary>
    ''' Returns True when 参数表 holds at least one row whose 参数名称 is "制作部平台". A null cmd makes the
    ''' lookup use the overload that takes no command.
    ''' </summary>
    Public Function isExisted(ByVal cmd As SqlClient.SqlCommand) As Boolean
        Dim objDataTable As DataTable
        objDataTable = ShowParameter(cmd, "制作部平台")
        If objDataTable.Rows.Count > 0 Then Return True
        Return False
    End Function

    ''' <summary> 
    ''' DES加密函数 
    ''' </summary> 
    ''' <param name="pToEncrypt">要加密的字符串</param> 
    ''' <returns>加密后的字符串</returns> 
    Public Function MD5Encrypt(ByVal pToEncrypt As String) As String
        ' Empty text returns "" before any cryptography runs.
        If Tools.GetTxt(pToEncrypt) = "" Then Return ""
        Dim sKey() As Byte = {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
        ' 定义DES加密后的密钥 
        Dim siv() As Byte = {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
        ' 定义DES加密后的向量 
        Dim des As DESCryptoServiceProvider = New DESCryptoServiceProvider ' DES加密服务对象 
        ' Encoding.Default is the machine's ANSI code page, so MD5Decrypt must run under the same
        ' code page to get the text back.
        Dim inputByteArray() As Byte = Encoding.Default.GetBytes(pToEncrypt) ' 把字符串放入byte数组 
        des.Key = sKey ' 设置密钥 
        des.IV = siv ' 设置向量 
        Dim ms As MemoryStream = New MemoryStream ' 内存流对象  
        ' DES runs in the provider's default CBC mode with PKCS7 padding, so the output is a
        ' multiple of 8 bytes. For example, a 3-byte input becomes 8 bytes, or 16 hex characters.
        Dim cs As CryptoStream = New CryptoStream(ms, des.CreateEncryptor, CryptoStreamMode.Write) ' 定义加密流 
        cs.Write(inputByteArray, 0, inputByteArray.Length)
        ' 加密 
        cs.FlushFinalBlock()
        ' 加密流清空 
        Dim ret As StringBuilder = New StringBuilder ' 定义返回对象 
        Dim b As Byte
        For Each b In ms.ToArray  ' 遍历加密后的byte数组 
            ' Each byte becomes two uppercase hex digits, which is the form MD5Decrypt parses
            ' back.
            ret.AppendFormat("{0:X2}", b)
            ' 转换成十六进制的字符串形式 
        Next
        ret.ToString()
        '把加密后的字符串返回 
        Return ret.ToString
    End Function

    ''' <summary> 
    ''' DES解密函数 
    ''' </summary> 
    ''' <param name="pToDecrypt">要解密的字符串</param> 
    ''' <returns>解密后的字符串</returns> 
    Public Function MD5Decrypt(ByVal pToDecrypt As String) As String
        If Tools.GetTxt(pToDecrypt) = "" Then Return ""
        Dim sKey() As Byte = {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
        ' 定义DES加密后的密钥 
        Dim siv() As Byte = {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
        ' 定义DES加密后的向量 
        Dim des As DESCryptoServiceProvider = New DESCryptoServiceProvider  ' DES解密服务对象 
        ' Expects the even-length hex text that MD5Encrypt produces. Each character pair becomes
        ' one byte, and a non-hex pair makes Convert.ToInt32 throw FormatException.
        Dim inputByteArray(pToDecrypt.Length \ 2 - 1) As Byte
        ' 定义byte数组 
        Dim x, i As Integer
        For x = 0 To (pToDecrypt.Length / 2) - 1
            ' 通过循环把要解密的字符串放入byte数组 
            i = Convert.ToInt32(pToDecrypt.Substring(x * 2, 2), 16)
            inputByteArray(x) = i
        Next

        des.Key = sKey
        ' 设置密钥 
        des.IV = siv
        ' 设置向量 
        Dim ms As MemoryStream = New MemoryStream
        ' 定义内存流 
        Dim cs As CryptoStream = New CryptoStream(ms, des.CreateDecryptor, CryptoStreamMode.Write)
        ' 定义解密流 
        cs.Write(inputByteArray, 0, inputByteArray.Length)
        ' 解密 
        cs.FlushFinalBlock()
        ' 解密流清空 
        Dim ret As New StringBuilder ' 定义返回对象 
        ' Decoding uses Encoding.Default, mirroring MD5Encrypt. Input not encrypted with the same
        ' key and IV typically fails earlier, in FlushFinalBlock, with a CryptographicException.
        Return Encoding.Default.GetString(ms.ToArray)
        ' 把解密后的字符串返回 
    End Function
    ''' <summary>
    ''' Returns every 参数表 row whose 参数名称 equals Name, with single quotes doubled so the value stays
    ''' inside the literal. cmd decides which GetDataTable overload runs.
    ''' </summary>
    Public Function ShowParameter(ByVal cmd As SqlClient.SqlCommand, ByVal Name As String) As DataTable
        Dim objDatatable As DataTable
        Dim strSql As String
        strSql = "select * from 参数表 where 参数名称='" & Replace(Name, "'", "''") & "'"
        If Not cmd Is Nothing Then
            objDatatable = g_Data.GetDataTable(cmd, strSql)
        Else
            objDatatable = g_Data.GetDataTable(strSql)
        End If
        Return objDatatable
    End Function
    ''' <summary>
    ''' Builds a client at run time: it reads the WSDL from url plus "?WSDL", turns it into CodeDom
    ''' types in _namespace, compiles them in memory as C#, creates classname and calls methodname
    ''' with args. Every call repeats both the download and the compilation.
    ''' </summary>
    Public Function InvokeWebservice(ByVal url As String, ByVal _namespace As String, ByVal classname As String, ByVal methodname As String, ByVal args() As Object) As Object
        Try
            Dim sd As System.Web.Services.Description.ServiceDescription
            Using wc As New System.Net.WebClient
                Using stream As IO.Stream = wc.OpenRead(url & "?WSDL")
                    sd = System.Web.Services.Description.ServiceDescription.Read(stream)
                End Using
            End Using
            Dim sdi As New System.Web.Services.Description.ServiceDescriptionImporter
            sdi.AddServiceDescription(sd, "", "")
            Dim cn As New System.CodeDom.CodeNamespace(_namespace)
            Dim ccu As System.CodeDom.CodeCompileUnit = New System.CodeDom.CodeCompileUnit
            ccu.Namespaces.Add(cn)
            sdi.Import(cn, ccu)
            Dim Icc As Microsoft.CSharp.CSharpCodeProvider = New Microsoft.CSharp.CSharpCodeProvider
            Dim cplist As New System.CodeDom.Compiler.CompilerParameters
            cplist.GenerateExecutable = False
            cplist.GenerateInMemory = True
            cplist.ReferencedAssemblies.Add("System.dll")
            cplist.ReferencedAssemblies.Add("System.Xml.dll")
            cplist.ReferencedAssemblies.Add("System.Web.Services.dll")
            cplist.ReferencedAssemblies.Add("System.Data.dll")
            Dim cr As System.CodeDom.Compiler.CompilerResults = Icc.CompileAssemblyFromDom(cplist, ccu)
            ' Compiler errors are joined one per line into a single exception, which the Catch
            ' below wraps again.
            If True = cr.Errors.HasErrors Then
                Dim sb As New System.Text.StringBuilder()
                For Each ce As System.CodeDom.Compiler.CompilerError In cr.Errors
                    sb.Append(ce.ToString())
                    sb.Append(System.Environment.NewLine)
                Next
                Throw New Exception(sb.ToString())
            End If
            Dim asm As System.Reflection.Assembly = cr.CompiledAssembly

            ' The type lookup ignores case and throws if _namespace.classname is missing.
            ' GetMethod by name alone throws AmbiguousMatchException when the name is overloaded.
            Dim t As Type = asm.GetType(_namespace & "." & classname, True, True)
            Dim obj As Object = Activator.CreateInstance(t)
            Dim mi As Reflection.MethodInfo = t.GetMethod(methodname)
            Dim teet As Object = mi.Invoke(obj, args)
            Return teet
        Catch ex As Exception
            ' Reflection wraps an exception thrown by the invoked method in a
            ' TargetInvocationException, so its InnerException is unwrapped here. In both cases
            ' the new exception's message is the original message, and its inner exception carries
            ' the original stack trace as text.
            If ex.InnerException Is Nothing Then
                Throw New Exception(ex.Message, New Exception(ex.StackTrace))
            End If
            Throw New Exception(ex.InnerException.Message, _
                New Exception(ex.InnerException.StackTrace))
        End Try
    End Function
End Module
