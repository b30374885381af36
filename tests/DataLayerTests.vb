' The pure rules of the data layer's SQL composer and value helpers (no database).
Public Class DataLayerTests
    <Fact>
    Public Sub InsertQuotesTextAndKeepsRawAndNumericValues()
        ' The composer keeps its fields between calls, and InitcomposeStr empties them; the update
        ' test below relies on this when the x set before its second InitcomposeStr does not
        ' appear.
        Tools.InitcomposeStr()
        ' Expected rendering: SetTxtValue doubles the apostrophe ('O''Neil'), SetTxtValueN adds
        ' the N prefix, numbers stay bare, SetValue text goes in raw (getdate()), True becomes 1,
        ' Nothing becomes NULL, and a Date becomes 'yyyy-MM-dd HH:mm:ss'.
        Tools.SetTxtValue("a", "O'Neil")
        Tools.SetTxtValueN("b", "中文")
        Tools.SetNumValue("c", 1.5)
        Tools.SetValue("d", "getdate()")
        Tools.SetValue("e", True)
        Tools.SetTxtValue("f", Nothing)
        Tools.SetTxtValue("g", #5/1/2024 10:20:30 AM#)
        Assert.Equal("insert into T (a,b,c,d,e,f,g) values ('O''Neil',N'中文',1.5,getdate(),1,NULL,'2024-05-01 10:20:30')",
                     Tools.ComposetoStr("insert", "T", ""))
    End Sub

    <Fact>
    Public Sub UpdateStartsAfreshAndTakesWhereOnlyWhenGiven()
        Tools.InitcomposeStr()
        Tools.SetNumValue("x", 1)
        Tools.InitcomposeStr()
        ' An empty string given to SetNumValue is written as NULL, not as 0.
        Tools.SetNumValue("y", "")
        Tools.SetValue("z", "z+1")
        Assert.Equal("update T set y=NULL,z=z+1 where id=2", Tools.ComposetoStr("update", "T", "id=2"))
        ' When the where argument is left out, no where clause is added.
        Assert.Equal("update T set y=NULL,z=z+1", Tools.ComposetoStr("update", "T"))
    End Sub

    <Fact>
    Public Sub AddTjJoinsConditionsWithAnd()
        Dim where As String = ""
        ' addTj changes where in place, and the first condition goes in without a leading "and",
        ' as the result "a=1 and b=2" shows.
        Tools.addTj(where, "a=1")
        Tools.addTj(where, "b=2")
        Assert.Equal("a=1 and b=2", where)
    End Sub

    <Fact>
    Public Sub GetTxtAndGetNumReadNullEmptyAndText()
        Assert.Equal("", Tools.GetTxt(DBNull.Value))
        Assert.Equal(0.0, Tools.GetNum(DBNull.Value))
        ' Empty text and non-numeric text both read as 0. The next line shows that spaces around a
        ' number are ignored.
        Assert.Equal(0.0, Tools.GetNum(""))
        Assert.Equal(0.0, Tools.GetNum("abc"))
        Assert.Equal(12.5, Tools.GetNum(" 12.5 "))
        Assert.Equal(1.0, Tools.GetNum(True))
    End Sub

    <Fact>
    Public Sub IsNumberTakesDigitsOnly()
        Assert.True(Tools.IsNumber("0012"))
        ' Only plain digits pass: a decimal point fails, an empty string fails, and leading zeros
        ' are accepted.
        Assert.False(Tools.IsNumber("1.5"))
        Assert.False(Tools.IsNumber(""))
    End Sub

    <Fact>
    Public Sub ExpressionWithIifEvaluatesAndBadOneGivesEmpty()
        Assert.Equal("10", Tools.ExpressionParser.CalculateExpressByIIF("IIF(1>0,2,3)*5"))
        ' An unfinished expression returns an empty string and does not throw.
        Assert.Equal("", Tools.ExpressionParser.CalculateExpressByIIF("IIF(1>0,"))
    End Sub
End Class
