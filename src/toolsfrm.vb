' Shared helpers for a WinForms program whose database work goes through g_Data. They read and
' write name/value rows in 参数表, save and restore C1FlexGrid column widths and order in 设置_列宽表,
' colour grid rows by comparison rules, copy a grid selection to the clipboard, clear or find
' controls, and fill a grid from a DataTable. Most members are Shared, but the colour members are
' instance members that read c1CellStyle, so initCellStyle must run on an instance, such as the
' one from getDefInstance, before getCellStyle, setGridcolor or setGridWuQicolor are used. SQL is
' built either with the Tools calls InitcomposeStr, then SetTxtValue, then ComposetoStr, or by
' concatenating strings.
Imports C1.Win.C1FlexGrid
Imports TELLEVAN.DataBase

Imports System.Data
Imports TELLEVAN
Public Class toolsfrm

#Region "声明"

#Region "变量声明"
   ''' <summary>
   ''' Created on the first call to getDefInstance and returned by every later call, so the cell
   ''' styles loaded into it are shared by all callers.
   ''' </summary>
   Private Shared DefInstance As toolsfrm

   '整个工作簿的cellStyle
   Private c1CellStyle As CellStyleCollection

#End Region

#End Region

   Public Shared Function getDefInstance() As toolsfrm
      If DefInstance Is Nothing Then
         DefInstance = New toolsfrm()
      End If

      Return DefInstance
   End Function

   ''' <summary>
   ''' Inserts a new row without checking whether the name already exists, so one name can have
   ''' several rows. ParametersString copes with this by taking the row with the highest id. Returns
   ''' what ExecuteNonQuery reports.
   ''' </summary>
   Public Shared Function AddParameters(ByVal one As String, ByVal two As String) As Boolean
      Tools.InitcomposeStr()
      Tools.SetTxtValueN("参数名称", one)
      Tools.SetTxtValueN("参数", two)
      Dim xString As String = Tools.ComposetoStr("insert", "参数表", "")
      Return g_Data.ExecuteNonQuery(xString)
   End Function
   ''' <summary>
   ''' Rewrites 参数 on every row whose 参数名称 equals one, duplicates included. Doubling quotes keeps a
   ''' name that contains an apostrophe a single literal.
   ''' </summary>
   Public Shared Function ModificationParameters(ByVal one As String, ByVal two As String) As Boolean
      Tools.InitcomposeStr()
      Tools.SetTxtValue("参数", two)
      Dim xString As String = Tools.ComposetoStr("update", "参数表", "参数名称='" & Replace(one, "'", "''") & "'")
      Return g_Data.ExecuteNonQuery(xString)
   End Function

   ''' <summary>
   ''' An empty tj returns the whole table. Otherwise only rows with that exact name are returned,
   ''' in no stated order, and logUserColor takes the first of them.
   ''' </summary>
   Public Shared Function ParametersList(ByVal tj As String) As DataTable
      Dim xString As String
      If tj = "" Then
         xString = "select * from 参数表 "
      Else
         xString = "select * from  参数表 where 参数名称=N'" & Replace(tj, "'", "''") & "'"
      End If

      Return g_Data.GetDataTable(xString)
   End Function

   '根据TJ 查询条件，查询，返回查询的参数值
   Public Shared Function ParametersString(ByVal tj As String) As String
      Dim xdt As DataTable
      Dim xString As String
      If tj = "" Then
         xString = "select * from 参数表 "
      Else
         ' Ordering by id desc makes row 0 the most recently inserted value for a name that
         ' appears more than once.
         xString = "select * from  参数表 where 参数名称='" & Replace(tj, "'", "''") & "' order by id desc"
      End If
      xdt = g_Data.GetDataTable(xString)
      ' With no match the result is "", so callers cannot tell a missing name from a stored empty
      ' value. With tj empty, the 参数 of whatever row the database returns first is used.
      If xdt.Rows.Count > 0 Then
         Return xdt.Rows(0).Item("参数")
      End If
      Return ""
   End Function
#Region "保存列宽"
   ''' <summary>
   ''' A grid is identified by product name, parent container name, grid name and Tag, where a
   ''' Nothing Tag is treated as "". c1.Parent.Name is dereferenced, so the grid must sit in a
   ''' container. Old rows for that key are deleted, then one row is inserted per column, column 0
   ''' included, holding index, name, width and server time. The inserts are separate statements.
   ''' </summary>
   Public Shared Sub saveColwidth(ByRef c1 As C1FlexGrid)
      '两行，用于确定唯一表格，保存列宽
      Dim ProgramName, containerName, CtlName, Tag As String
      ProgramName = Application.ProductName
      containerName = c1.Parent.Name
      CtlName = c1.Name
      Tag = If(c1.Tag, "")

      '先删除
      g_Data.ExecuteNonQuery("delete from 设置_列宽表 where 程序名称='" & ProgramName & "' and 窗体名称='" & containerName & "' and 控件名='" & CtlName & "' and 标识='" & Tag & "' ")
      Dim xString As String
      '再插入数据
      For i As Integer = 0 To c1.Cols.Count - 1
         Call Tools.InitcomposeStr()
         Tools.SetTxtValue("程序名称", ProgramName)
         Tools.SetTxtValue("窗体名称", containerName)
         Tools.SetTxtValue("控件名", CtlName)
         Tools.SetTxtValue("标识", Tag)
         Tools.SetTxtValue("列序号", i)
         Tools.SetTxtValue("列名", c1.Cols(i).Name)
         Tools.SetTxtValue("列宽度", c1.Cols(i).Width)
         Tools.SetTxtValue("修改时间", ClsCommon.GetServerTime)
         xString = Tools.ComposetoStr("insert", "设置_列宽表", "")
         g_Data.ExecuteNonQuery(xString)
      Next
   End Sub

   ''' <summary>
   ''' Same as saveColwidth but stores the caller's ctlName instead of c1.Name. getColwidth looks
   ''' rows up by c1.Name, so it only finds these rows when ctlName equals the grid's own name.
   ''' </summary>
   Public Shared Sub saveColwidth_ctlName(ByRef c1 As C1FlexGrid, ctlName As String)
      '两行，用于确定唯一表格，保存列宽
      Dim ProgramName, containerName, xCtlName, Tag As String
      ProgramName = Application.ProductName
      containerName = c1.Parent.Name
      xCtlName = ctlName
      Tag = If(c1.Tag, "")

      '先删除
      g_Data.ExecuteNonQuery("delete from 设置_列宽表 where 程序名称='" & ProgramName & "' and 窗体名称='" & containerName & "' and 控件名='" & xCtlName & "' and 标识='" & Tag & "' ")
      Dim xString As String
      '再插入数据
      For i As Integer = 0 To c1.Cols.Count - 1
         Call Tools.InitcomposeStr()
         Tools.SetTxtValue("程序名称", ProgramName)
         Tools.SetTxtValue("窗体名称", containerName)
         Tools.SetTxtValue("控件名", xCtlName)
         Tools.SetTxtValue("标识", Tag)
         Tools.SetTxtValue("列序号", i)
         Tools.SetTxtValue("列名", c1.Cols(i).Name)
         Tools.SetTxtValue("列宽度", c1.Cols(i).Width)
         Tools.SetTxtValue("修改时间", ClsCommon.GetServerTime)
         xString = Tools.ComposetoStr("insert", "设置_列宽表", "")
         g_Data.ExecuteNonQuery(xString)
      Next
   End Sub
   ''' <summary>
   ''' Applies saved rows in 列序号 order. For each row it finds the column with the same name among
   ''' columns 1 and up, sets its width and moves it to the saved index. Example: saved (1,"B") then
   ''' (2,"A") on columns [0,A,B]: B moves to 1 giving [0,B,A], then A is already at 2. The
   ''' ascending order matters because every Move shifts the other columns.
   ''' </summary>
   Public Shared Sub getColwidth(ByRef c1 As C1FlexGrid)
      '两行，用于确定唯一表格，读取列宽
      Dim ProgramName, containerName, CtlName, Tag As String
      ProgramName = Application.ProductName
      containerName = c1.Parent.Name
      CtlName = c1.Name
      Tag = If(c1.Tag, "")
      Dim xdt As DataTable
      For j1 As Integer = 1 To c1.Cols.Count - 1
         If c1.Cols(j1).DataType Is GetType(DateTime) Then
            c1.Cols(j1).Format = "yyyy-MM-dd HH:mm:ss"
         End If
      Next
      xdt = g_Data.GetDataTable("select * from 设置_列宽表 where 程序名称='" & ProgramName & "' and 窗体名称='" & containerName & "' and 控件名='" & CtlName & "' and 标识='" & Tag & "' order by 列序号 ")
      For i As Integer = 0 To xdt.Rows.Count - 1
         For j As Integer = 1 To c1.Cols.Count - 1
            If c1.Cols(j).DataType Is GetType(DateTime) Then
               c1.Cols(j).Format = "yyyy-MM-dd HH:mm:ss"
            End If
            If c1.Cols(j).Name = Tools.GetTxt((xdt.Rows(i).Item("列名"))) Then
               c1.Cols(j).Width = Tools.GetNum(xdt.Rows(i).Item("列宽度"))
               ' If the grid now has fewer columns than the saved index, the width is still
               ' applied but the column stays where it is.
               If Tools.GetNum(xdt.Rows(i).Item("列序号")) < c1.Cols.Count Then
                  c1.Cols(j).Move(Tools.GetNum(xdt.Rows(i).Item("列序号")))
               End If
               Exit For
            End If
         Next
      Next
   End Sub
#End Region

#Region "颜色规则"
   ''' <summary>
   ''' Builds one tab-separated style definition string from four fixed colours and four colours
   ''' read by logUserColor, then parses it into the Styles collection of a grid created only for
   ''' this purpose and keeps that collection in c1CellStyle. Until this runs, c1CellStyle is
   ''' Nothing.
   ''' </summary>
   Public Sub initCellStyle()
      Dim c1 As C1FlexGrid = New C1FlexGrid
      Dim xString As String

      '暂时写上固定值，必须有红，绿，黄，蓝 四种颜色
      xString = "红{BackColor:247, 100, 100;}" & ControlChars.Tab
      xString = xString & "绿{BackColor:16, 179, 4;}" & ControlChars.Tab
      xString = xString & "黄{BackColor:250, 242, 31;}" & ControlChars.Tab
      xString = xString & "蓝{BackColor:57, 107, 250;}" & ControlChars.Tab

      xString = xString & logUserColor("外返") & ControlChars.Tab
      xString = xString & logUserColor("特急") & ControlChars.Tab
      xString = xString & logUserColor("误期") & ControlChars.Tab
      xString = xString & logUserColor("不成套") & ControlChars.Tab

      c1CellStyle = c1.Styles
      c1CellStyle.ParseString(xString)

   End Sub

   ''' <summary>
   ''' Uses the newest-unordered first 参数表 row for the name, with its value stored pipe-separated.
   ''' For example "255|0|0" becomes "{BackColor:255,0,0;}" after the stored name. Without a row,
   ''' only the four names listed below get a default, and any other name yields "".
   ''' </summary>
   Private Shared Function logUserColor(ByVal c As String) As String
      Dim tmpStr As String = ""
      Dim xdt As DataTable = New DataTable
      xdt = toolsfrm.ParametersList(c)
      If xdt.Rows.Count > 0 Then
         Dim yanse As String = xdt.Rows(0).Item("参数")
         tmpStr = xdt.Rows(0).Item("参数名称") & "{BackColor:" & yanse.Replace("|", ",") & ";}"
      Else
         If c = "外返" Then tmpStr = c & "{BackColor:255, 255, 0;}"
         If c = "特急" Then tmpStr = c & "{BackColor:255, 0, 0;}"
         If c = "误期" Then tmpStr = c & "{BackColor:255, 128, 64;}"
         If c = "不成套" Then tmpStr = c & "{BackColor:128, 255, 128;}"
      End If
      Return tmpStr
   End Function

   Public Function getCellStyle(ByVal xStyle As String) As CellStyle
      getCellStyle = c1CellStyle(xStyle)
   End Function


   '设置颜色 比较单位可以为
   '">"
   '"<"
   '"="
   '"<>"
   '"小于" 用于日期比较
   ' theSpecial 表名比较的一方是 列值
   Public Sub setGridcolor(ByVal c1 As C1FlexGrid, ByVal colName As String, ByVal comp As String, ByVal xValue As Object, ByVal xColor As String, Optional ByVal haved As Boolean = False, Optional ByVal theSpecial As Boolean = False)
      ' Unless haved is True, rows 1 and up are first reset to Normal, so only this rule's colours
      ' remain. Pass True to layer several rules, with later matches overwriting earlier ones. The
      ' reset happens even if colName is then not found.
      If Not haved Then
         For j As Integer = 1 To c1.Rows.Count - 1
            c1.Rows(j).Style = c1.Styles(CellStyleEnum.Normal)
         Next
      End If
      Dim hasCol As Boolean
      For i As Integer = 0 To c1.Cols.Count - 1
         If c1.Cols(i).Name = colName Then
            hasCol = True
            Exit For
         End If
      Next
      If Not hasCol Then Exit Sub

      ' With theSpecial, xValue is the name of a second column, and each row compares its own two
      ' cells. If that column is missing, nothing is coloured.
      If theSpecial Then
         hasCol = False
         For i As Integer = 0 To c1.Cols.Count - 1
            If c1.Cols(i).Name = xValue Then
               hasCol = True
               Exit For
            End If
         Next
         If Not hasCol Then Exit Sub

         For j As Integer = 1 To c1.Rows.Count - 1
            ' Rows whose colName cell is empty are never coloured. A comp value that is not listed
            ' colours nothing.
            If GetTxt(c1.Rows(j).Item(colName)) <> "" Then
               If comp = "=" Then
                  ' "=" compares the raw cell objects with late-bound equality, while ">" and "<"
                  ' compare GetNum values and "<>" compares GetTxt text.
                  If c1.Rows(j).Item(colName) = c1.Rows(j).Item(xValue) Then
                     c1.Rows(j).Style = getCellStyle(xColor)
                  End If
               ElseIf comp = ">" Then
                  If GetNum(c1.Rows(j).Item(colName)) > GetNum(c1.Rows(j).Item(xValue)) Then
                     c1.Rows(j).Style = getCellStyle(xColor)
                  End If
               ElseIf comp = "<" Then
                  If GetNum(c1.Rows(j).Item(colName)) < GetNum(c1.Rows(j).Item(xValue)) Then
                     c1.Rows(j).Style = getCellStyle(xColor)
                  End If
               ElseIf comp = "<>" Then
                  If GetTxt(c1.Rows(j).Item(colName)) <> GetTxt(c1.Rows(j).Item(xValue)) Then
                     c1.Rows(j).Style = getCellStyle(xColor)
                  End If
               End If
            End If
         Next
      Else
         For j As Integer = 1 To c1.Rows.Count - 1
            If GetTxt(c1.Rows(j).Item(colName)) <> "" Then
               If comp = "=" Then
                  ' In this branch xValue is a constant compared against every row's colName cell.
                  If c1.Rows(j).Item(colName) = xValue Then
                     c1.Rows(j).Style = getCellStyle(xColor)
                  End If
               ElseIf comp = ">" Then
                  If GetNum(c1.Rows(j).Item(colName)) > xValue Then
                     c1.Rows(j).Style = getCellStyle(xColor)
                  End If
               ElseIf comp = "<" Then
                  If GetNum(c1.Rows(j).Item(colName)) < xValue Then
                     c1.Rows(j).Style = getCellStyle(xColor)
                  End If
               ElseIf comp = "<>" Then
                  If GetTxt(c1.Rows(j).Item(colName)) <> xValue Then
                     c1.Rows(j).Style = getCellStyle(xColor)
                  End If
               ElseIf comp = "小于" Then '主要用于日期的比较
                  If Convert.ToDateTime(GetTxt(c1.Rows(j).Item(colName))) < xValue Then
                     c1.Rows(j).Style = getCellStyle(xColor)
                  End If
               End If
            End If
         Next

      End If

   End Sub

   ''' <summary>
   ''' Colours each row whose colName text contains "-". The StartsWith test covers position 0 and
   ''' IndexOf &gt; 0 covers any later position, for example "-3" or "2-1". Existing row styles are
   ''' not reset first, so this layers over earlier colouring.
   ''' </summary>
   Public Sub setGridWuQicolor(ByVal c1 As C1FlexGrid, ByVal colName As String, ByVal xColor As String)
      Dim hasCol As Boolean
      For i As Integer = 0 To c1.Cols.Count - 1
         If c1.Cols(i).Name = colName Then
            hasCol = True
            Exit For
         End If
      Next
      If Not hasCol Then Exit Sub

      For j As Integer = 1 To c1.Rows.Count - 1
         If GetTxt(c1.Rows(j).Item(colName)) <> "" Then
            If GetTxt(c1.Rows(j).Item(colName)).StartsWith("-") Or GetTxt(c1.Rows(j).Item(colName)).IndexOf("-") > 0 Then
               c1.Rows(j).Style = getCellStyle(xColor)
            End If
         End If
      Next
   End Sub


#End Region

#Region "复制"

   Public Shared Sub gridToClip(ByVal grid As C1.Win.C1FlexGrid.C1FlexGrid)
      Dim colFirst1 As Integer
      Dim colLast As Integer
      Dim rowFirst As Integer
      Dim rowLast As Integer
      Dim i As Integer
      Dim j As Integer
      Dim tmpline As String = ""

      ' Row/Col is where selection started and RowSel/ColSel where it ended, so they are reversed
      ' when the user drags up or left. The swaps below normalise them, so Row=5 and RowSel=2 copy
      ' rows 2 to 5.
      rowFirst = grid.Row
      rowLast = grid.RowSel
      colFirst1 = grid.Col
      colLast = grid.ColSel


      If rowFirst > rowLast Then
         i = rowFirst
         rowFirst = rowLast
         rowLast = i
      End If
      If colFirst1 > colLast Then
         i = colFirst1
         colFirst1 = colLast
         colLast = i
      End If
      ' The first line holds column names, then one line per row. Every cell, including the last,
      ' is followed by a tab, and lines end with CR only.
      For j = colFirst1 To colLast
         tmpline = tmpline & grid.Cols(j).Name & ControlChars.Tab
      Next j
      tmpline = tmpline & ControlChars.Cr

      For i = rowFirst To rowLast

         For j = colFirst1 To colLast

            ' Tabs and CRs inside a value are removed so they cannot split cells or lines. Nothing
            ' and DBNull become "".
            tmpline = tmpline & If(grid.Rows(i).Item(j) Is Nothing OrElse grid.Rows(i).Item(j) Is DBNull.Value, "", grid.Rows(i).Item(j).ToString.Replace(ControlChars.Tab, "").Replace(ControlChars.Cr, "")) & ControlChars.Tab

         Next j

         tmpline = tmpline & ControlChars.Cr
      Next


      Clipboard.SetDataObject(tmpline)

   End Sub
#End Region

#Region "删除控件中填写的项"
   ''' <summary>
   ''' Walks the control tree recursively. A control with children is only descended into and is
   ''' never cleared itself. The exact type-name match means subclasses of TextBox or ComboBox are
   ''' left untouched.
   ''' </summary>
   Public Shared Sub clearTxt(ByVal thecontrol As System.Windows.Forms.Control)
      For Each subcontrol As Control In thecontrol.Controls
         If subcontrol.Controls.Count <> 0 Then
            clearTxt(subcontrol)
         Else
            Dim name As String = subcontrol.GetType().ToString()
            Select Case name
               Case "System.Windows.Forms.TextBox", "System.Windows.Forms.ComboBox"
                  subcontrol.Text = ""
            End Select
         End If
      Next
   End Sub
#End Region

#Region "获取空间实例"
   '此函数格式化会乱，暂时不要格式化。
   Public Shared Function getControl(ByRef x As Control.ControlCollection, ByVal ctlName As String) As Control
      ' Searches only the direct members of x, not nested containers. Returns the first control
      ' with that name, or Nothing.
      getControl = Nothing
      For i As Integer = 0 To x.Count - 1
         If x(i).Name = ctlName Then
            getControl = x(i)
            Exit For
         End If
      Next
   End Function

   Public Shared Function getCheckbox(ByRef x As Control.ControlCollection, ByVal ctlName As String) As CheckBox
      ' The match is assigned to a CheckBox result, so a control of another type with that name
      ' fails the conversion. The same holds for getRadioButton and getCombox with their own
      ' types.
      getCheckbox = Nothing
      For i As Integer = 0 To x.Count - 1
         If x(i).Name = ctlName Then
            getCheckbox = x(i)
            Exit For
         End If
      Next
   End Function

   Public Shared Function getRadioButton(ByRef x As Control.ControlCollection, ByVal ctlName As String) As RadioButton
      getRadioButton = Nothing
      For i As Integer = 0 To x.Count - 1
         If x(i).Name = ctlName Then
            getRadioButton = x(i)
            Exit For
         End If
      Next
   End Function

   Public Shared Function getCombox(ByRef x As Control.ControlCollection, ByVal ctlName As String) As ComboBox
      getCombox = Nothing
      For i As Integer = 0 To x.Count - 1
         If x(i).Name = ctlName Then
            getCombox = x(i)
            Exit For
         End If
      Next
   End Function
#End Region

#Region " 将grid的内容按照 data中的内容更新，不要直接赋值 赋值后，grid的绑定会可能带来新的问题"
   Public Shared Sub rstogrid(ByVal data As DataTable, ByVal grid As C1.Win.C1FlexGrid.C1FlexGrid)
      ' Rebuilds the grid by hand: column 0 stays as a fixed 16-pixel header, and one typed column
      ' is added per DataTable column. Values are then copied cell by cell, so the grid is left
      ' unbound from data.
      grid.Clear()  '不要放入datasource中
      grid.Cols(0).Width = 16
      '创建列
      '第一步删除原有的列
      Dim i, j As Integer
      Dim col As Column

      ' A For loop's end value is read once, so removing index 1 Count-1 times deletes every
      ' column except column 0.
      For j = 1 To grid.Cols.Count - 1
         grid.Cols.Remove(1)
      Next

      '第二步加入新的列
      For j = 0 To data.Columns.Count - 1
         col = grid.Cols.Add()
         col.Caption = data.Columns(j).ColumnName
         col.Name = data.Columns(j).ColumnName
         col.DataType = data.Columns(j).DataType

      Next
      grid.DataSource = Nothing

      '第三步，删除行
      For j = 1 To grid.Rows.Count - 1
         grid.Rows.Remove(1)
      Next


      '第四步 加入记录
      ' Redraw stays off while rows are added, so the grid is painted once at the end.
      grid.Redraw = False

      For i = 0 To data.Rows.Count - 1
         grid.Rows.Add()

         For j = 0 To data.Columns.Count - 1

            grid(i + 1, j + 1) = data.Rows(i).Item(j)
         Next
      Next
      grid.Redraw = True
      ' Column widths are sized to the copied content once everything has been drawn.
      grid.AutoSizeCols()

   End Sub

#End Region
   ''' <summary>
   ''' Writes 1-based row numbers into column 0 and blanks the header cell. A Nothing grid is
   ''' ignored. The row count is read once before the loop.
   ''' </summary>
   Public Shared Sub SetSerial(ByVal cfg As C1.Win.C1FlexGrid.C1FlexGrid)
      Dim i As Integer
      If cfg Is Nothing Then Exit Sub
      cfg.Cols(0).Width = 30
      cfg.Rows(0).Item(0) = ""
      Dim intR As Integer = cfg.Rows.Count
      For i = 1 To intR - 1
         cfg.Rows(i).Item(0) = i
      Next
   End Sub

#Region "自定义表显示"
   Public Shared Sub Tableset(ByVal cj As String, ByRef dt As DataTable)
      Dim custstr As String
      Dim strs() As String
      Dim i As Integer
      Dim xdt As DataTable
      ' Reads the column list for workshop cj. If there is no row, dt is left unchanged.
      xdt = g_Data.GetDataTable("select 项目 from 生产_看板选项" & " where 车间=" & "'" & Replace(cj, "'", "''") & "'")
      If xdt.Rows.Count > 0 Then
         custstr = xdt.Rows(0).Item("项目")
         ' Full-width commas are turned into ASCII commas before splitting. The split entries are
         ' not trimmed, while column names are, so list entries must match column names exactly.
         custstr = custstr.Replace("，", ",")
         strs = (custstr.Split(","))
         Try
            ' i advances only when a column is kept, because Remove shifts the next column into
            ' position i. Kept columns keep their order. Any exception is swallowed, which can
            ' leave dt only partly trimmed.
            Do While i <= dt.Columns.Count - 1
               If Array.IndexOf(strs, Trim(dt.Columns(i).ColumnName)) = -1 Then
                  dt.Columns.Remove(dt.Columns(i))
               Else
                  i += 1
               End If
            Loop
         Catch ex As Exception
         End Try
      End If

   End Sub
#End Region


   Public Shared Function GetServerTime() As Date
      Dim xString As String = "select getdate()"
      ' The server's getdate() result passes through a String and is converted back to Date on
      ' return, so it is subject to the current culture's text conversion.
      xString = g_Data.GetOneResult(xString)
      Return xString

   End Function
End Class
