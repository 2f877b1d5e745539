Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Odbc
Imports System.Configuration


''' <summary>
''' Serves order, table and print-queue operations as web methods over an ODBC database named by the
''' MyConnectionString app setting. Four runners (excute, excuterecordset, getrecordset,
''' getrecordset_t) each open their own connection, send set names gb2312, attach through bind any
''' values that params recorded for the exact SQL text, and close the connection again; they trap
''' errors with On Error and report them as error text or as the partly built result. Most higher
''' methods build SQL with params, run it once through excuterecordset to get an error message, then
''' run it again through getrecordset1 to read rows, and return "OK" or the first error text.
''' Printing methods only queue jobs: print_danju inserts one row per job into brinotia_dayinduilie,
''' and the brinotia_dfcrelation row named after the document switches which kinds of job are made.
''' No statement runs inside a transaction, so a failure part way leaves earlier writes in place.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Runs strsql through a data reader and closes the reader at once without reading any row, so
    ''' it only tells whether the statement executes: the result is "OK" on success or the text of
    ''' Err.Description. Callers use it as a pre-check before getrecordset1, whose own failure would
    ''' surface as an exception instead of a message.
    ''' </summary>
    <WebMethod()> _
    Public Function excuterecordset(ByVal strsql As String) As String
        On Error GoTo errhandler
        Dim cn As OdbcConnection
        Dim cm As OdbcCommand
        Dim dr As OdbcDataReader
        Dim constr As String
        constr = ConfigurationManager.AppSettings("MyConnectionString")
        cn = New OdbcConnection(constr)
        cm = New OdbcCommand("", cn)
        cn.Open()
        ' The character-set command runs on the same connection before the caller's statement and
        ' before bind attaches anything, so the recorded parameters belong only to strsql.
        cm.CommandText = "set names gb2312"
        cm.ExecuteNonQuery()
        ' bind finds its values by the exact CommandText, so CommandText must hold strsql before
        ' bind is called; SQL not built by params gets no parameters and runs as written.
        cm.CommandText = strSQL
        bind(cm)
        ' The statement really executes here, so a select that is checked this way and then read
        ' through getrecordset1 runs twice on the database.
        dr = cm.ExecuteReader()
        dr.Close()
        cn.Close()
        cn.Dispose()
        excuterecordset = "OK"
        Exit Function
errhandler:
        ' Close on a connection that never opened does nothing, and the error is returned as text
        ' instead of being raised.
        cn.Close()
        excuterecordset = Err.Description
    End Function


    ''' <summary>
    ''' Copies the whole result of strsql into a new DataTable inside a new DataSet: first one
    ''' column per reader field with its name and .NET type, then every row value by value, with
    ''' nulls kept as DBNull. The table joins the DataSet only after all rows were read, so on any
    ''' error the returned DataSet holds no table at all; getrecordset1 then fails on Tables(0),
    ''' which is why callers usually check the same SQL with excuterecordset first.
    ''' </summary>
    <WebMethod()> _
    Public Function getrecordset(ByVal strsql As String) As DataSet
        On Error GoTo errhandler
        Dim cn As OdbcConnection
        Dim cm As OdbcCommand
        Dim dr As OdbcDataReader
        Dim constr As String
        constr = ConfigurationManager.AppSettings("MyConnectionString")
        cn = New OdbcConnection(constr)
        cm = New OdbcCommand("", cn)
        Dim dt As DataTable
        dt = New DataTable
        Dim ds As DataSet
        ds = New DataSet

        Dim dc As DataColumn
        Dim dtr As DataRow
        Dim i As Integer


        cn.Open()
        cm.CommandText = "set names gb2312"
        cm.ExecuteNonQuery()
        cm.CommandText = strSQL
        bind(cm)
        dr = cm.ExecuteReader()
        ' Column names must be distinct within the result, because adding a second column with a
        ' name already present raises and sends the method to errhandler.
        For i = 0 To dr.FieldCount - 1
            dc = New DataColumn
            dc.ColumnName = dr.GetName(i)
            dc.DataType = dr.GetFieldType(i)
            dt.Columns.Add(dc)
        Next
        Do While dr.Read
            dtr = dt.NewRow
            For i = 0 To dr.FieldCount - 1
                ' Values are copied by ordinal, which matches the column order built in the loop
                ' above.
                dtr.Item(i) = dr.Item(i)
            Next
            dt.Rows.Add(dtr)
        Loop

        dr.Close()
        cn.Close()
        cn.Dispose()
        ds.Tables.Add(dt)
        getrecordset = ds
        Exit Function
errhandler:
        cn.Close()
        getrecordset = ds
    End Function
    ''' <summary>
    ''' Runs a statement that returns no rows and answers "OK" or the error text. The count of
    ''' affected rows is not looked at, so an update or delete that matches nothing still yields
    ''' "OK".
    ''' </summary>
    <WebMethod()> _
    Public Function excute(ByVal strSQL As String) As String
        On Error GoTo errhandler
        Dim cn As OdbcConnection
        Dim cm As OdbcCommand

        Dim constr As String
        constr = ConfigurationManager.AppSettings("MyConnectionString")
        cn = New OdbcConnection(constr)


        cn.Open()

        cm = New OdbcCommand("", cn)
        cm.CommandText = "set names gb2312"
        cm.ExecuteNonQuery()


        cm.CommandText = strSQL
        bind(cm)
        cm.ExecuteNonQuery()
        cn.Close()
        excute = "OK"
        Exit Function
errhandler:
        cn.Close()
        excute = Err.Description
    End Function

    ''' <summary>
    ''' Protected wrapper over excute with the same "OK" or error-text result.
    ''' </summary>
    Protected Function excute1(ByVal strsql As String) As String
        excute1 = excute(strsql)
    End Function

    ''' <summary>
    ''' Protected wrapper over excuterecordset with the same "OK" or error-text result.
    ''' </summary>
    Protected Function excuterecordset1(ByVal strsql As String) As String
        excuterecordset1 = excuterecordset(strsql)
    End Function

    ''' <summary>
    ''' Returns all rows of the first table through Select() without a filter. An empty result gives
    ''' a zero-length array whose GetUpperBound(0) is -1, so the For loops callers run over it do
    ''' nothing. When getrecordset failed there is no Tables(0) and this line raises into the
    ''' caller's On Error handler, or further up if the caller has none.
    ''' </summary>
    Protected Function getrecordset1(ByVal strsql As String) As DataRow()
        getrecordset1 = getrecordset(strsql).Tables(0).Select
    End Function

    ''' <summary>
    ''' Same reading loop as getrecordset but returns the DataTable itself. On error the table is
    ''' returned as far as it was filled, which may be nothing, some columns, or columns with some
    ''' rows, so the caller always gets a table and no error text.
    ''' </summary>
    Protected Function getrecordset_t(ByVal strsql As String) As DataTable
        On Error GoTo errhandler
        Dim cn As OdbcConnection
        Dim cm As OdbcCommand
        Dim dr As OdbcDataReader
        Dim constr As String
        constr = ConfigurationManager.AppSettings("MyConnectionString")
        cn = New OdbcConnection(constr)
        cm = New OdbcCommand("", cn)
        Dim dt As DataTable
        dt = New DataTable
        Dim dc As DataColumn
        Dim dtr As DataRow
        Dim i As Integer


        cn.Open()
        cm.CommandText = "set names gb2312"
        cm.ExecuteNonQuery()
        cm.CommandText = strSQL
        bind(cm)
        dr = cm.ExecuteReader()
        For i = 0 To dr.FieldCount - 1
            dc = New DataColumn
            dc.ColumnName = dr.GetName(i)
            dc.DataType = dr.GetFieldType(i)
            dt.Columns.Add(dc)
        Next
        Do While dr.Read
            dtr = dt.NewRow
            For i = 0 To dr.FieldCount - 1
                dtr.Item(i) = dr.Item(i)
            Next
            dt.Rows.Add(dtr)
        Loop

        dr.Close()
        cn.Close()
        cn.Dispose()


        getrecordset_t = dt
        Exit Function
errhandler:
        cn.Close()
        getrecordset_t = dt
    End Function

    ''' <summary>
    ''' Decides in two passes over brinotia_udrrrelation whether userid holds rightid. First each
    ''' right linked straight to the user (rtnbr) is checked with ishavesonright, so holding an
    ''' ancestor of rightid in brinotia_right counts; then each role linked to the user (rlnbr) is
    ''' checked with ishaveroleright. The first match returns True; a query error returns False, the
    ''' same answer as having no right.
    ''' </summary>
    <WebMethod()> _
    Public Function ishaveright(ByVal userid As String, ByVal rightid As String) As Boolean
        '判断该用户是否有权利id为【rightid】
        Dim i As Long
        Dim strsql As String
        Dim strtemp As String
        strsql = params("select rtnbr from brinotia_udrrrelation where usnbr=? and rtnbr is not null", userid)
        ' The select runs here only to learn whether it fails and again below to fetch rows; the
        ' params entry stays in sqlvalues, so the second run binds the same userid.
        strtemp = excuterecordset(strsql)
        If strtemp <> "OK" Then
            ishaveright = False
            Exit Function
        End If
        Dim dr() As DataRow
        dr = getrecordset1(strsql)
        For i = 0 To dr.GetUpperBound(0)
            ' Example: if the user holds R1 and brinotia_right has R1 as rtpnbr of R5, a request
            ' for R5 succeeds through ishavesonright(R1, R5).
            If ishavesonright(dr(i).Item("rtnbr"), rightid) = True Then
                ishaveright = True
                Exit Function
            End If
        Next

        strsql = params("select rlnbr from brinotia_udrrrelation where usnbr=? and rlnbr is not null", userid)
        strtemp = excuterecordset(strsql)
        If strtemp <> "OK" Then
            ishaveright = False
            Exit Function
        End If
        dr = getrecordset1(strsql)
        For i = 0 To dr.GetUpperBound(0)
            If ishaveroleright(dr(i).Item("rlnbr"), rightid) = True Then
                ishaveright = True
                Exit Function
            End If
        Next
        ishaveright = False
    End Function


    ''' <summary>
    ''' Returns True when sonid equals parentid or lies anywhere below it in brinotia_right, where
    ''' each row's rtpnbr names the parent of its rtrfnbr. It searches depth-first: read the
    ''' children of parentid, then recurse into each. The parent links must not form a cycle,
    ''' because no visited set is kept and the recursion would not end. A query error at any level
    ''' counts as not found at that level.
    ''' </summary>
    <WebMethod()> _
    Protected Function ishavesonright(ByVal parentid As String, ByVal sonid As String) As Boolean
        '判断parentid的权利中是否有上下级关系
        Dim dr() As DataRow
        Dim strsql As String
        Dim strtemp As String
        Dim i As Long
        ' This equality is the stop case of the recursion and also makes every right count as its
        ' own descendant.
        If parentid = sonid Then
            ishavesonright = True
            Exit Function
        End If
        strsql = "select rtrfnbr from brinotia_right where rtpnbr='" & parentid & "'"

        strtemp = excuterecordset(strsql)
        If strtemp <> "OK" Then
            ishavesonright = False
            Exit Function
        End If
        dr = getrecordset1(strsql)
        For i = 0 To dr.GetUpperBound(0)
            If dr(i).Item("rtrfnbr") = sonid Then
                ishavesonright = True
                Exit Function
            End If
            ' Recursing into each child reaches grandchildren and deeper, e.g. R1 to R3 to R5 when
            ' R5 sits two levels under R1.
            If ishavesonright(dr(i).Item("rtrfnbr"), sonid) = True Then
                ishavesonright = True
                Exit Function
            End If
        Next
        ishavesonright = False
    End Function

    ''' <summary>
    ''' Returns True when roleid, or any role reachable through brinotia_role rows whose rlpnbr is
    ''' roleid, has in brinotia_udrrrelation a right that equals rightid or is an ancestor of it.
    ''' The role's own rights are checked first, then each listed rlrfnbr is searched the same way,
    ''' so a role holds everything held by the roles listed under it. The role links must not form a
    ''' cycle, for the same reason as in ishavesonright.
    ''' </summary>
    <WebMethod()> _
        Protected Function ishaveroleright(ByVal roleid As String, ByVal rightid As String) As Boolean
        '判断该角色是否有权利rightid
        Dim dr() As DataRow
        Dim i As Long
        Dim strsql As String
        Dim strtemp As String
        strsql = "select rtnbr from brinotia_udrrrelation where rlnbr='" & roleid & "' and rtnbr is not null"
        strtemp = excuterecordset(strsql)
        If strtemp <> "OK" Then
            ishaveroleright = False
            Exit Function
        End If
        dr = getrecordset1(strsql)
        For i = 0 To dr.GetUpperBound(0)
            If ishavesonright(dr(i).Item("rtnbr"), rightid) = True Then
                ishaveroleright = True
                Exit Function
            End If
        Next

        ' Rows whose rlpnbr is this role give the roles searched next; their rights count for
        ' roleid.
        strsql = "select rlrfnbr from brinotia_role where rlpnbr='" & roleid & "'"
        strtemp = excuterecordset(strsql)
        If strtemp <> "OK" Then
            ishaveroleright = False
            Exit Function
        End If
        dr = getrecordset1(strsql)
        For i = 0 To dr.GetUpperBound(0)
            If ishaveroleright(dr(i).Item("rlrfnbr"), rightid) = True Then
                ishaveroleright = True
                Exit Function
            End If
        Next
        ishaveroleright = False
    End Function

    ''' <summary>
    ''' Queues one print job by inserting a row into brinotia_dayinduilie; nothing is printed here.
    ''' The row gets a fresh dd key of eight digits from getMaxRfnum and the web server's clock as
    ''' ddtime, and the result is "OK" or the error text from excute.
    ''' </summary>
    Protected Function print_danju(ByVal danjutype As String, ByVal person As String, ByVal zhangdanid As String, _
                       ByVal content As String, ByVal ddprintname As String, ByVal ddprnbr As String, ByVal ddxnbr As String, ByVal ddto As String) As String
        '第1个参数是打印的单据类型（有：点菜单，叫起单，菜单，退菜单，催菜单，二单，指示单）
        '第2个参数是操作员id
        '第3个参数是打印的张单id
        '第4个参数是打印的内容，分别是id，用逗号隔开
        '第5个参数是打印设施的名称
        '第6个参数是打印设施的id
        '第7个参数是打印小组的id
        '第8个参数是要打印的对象

        Dim rfnbr As String
        ' The key is the current maximum plus one, so the insert must follow before another key is
        ' drawn from this table; e.g. a largest key dd00000041 gives dd00000042.
        rfnbr = getMaxRfnum("brinotia_dayinduilie", "ddrfnbr", "dd", 8)

        Dim strsql As String
        Dim strtemp As String

        ' ddtime comes from Now on the web server formatted as yyyy-MM-dd HH:mm:ss, not from the
        ' database clock that getsysdate reads for fasong.
        strsql = params("insert into brinotia_dayinduilie(ddrfnbr,ddtype,ddperson,ddzhangdanid,dddesc,ddtime,ddprintname,ddprnbr,ddxnbr,ddto) values (?,?,?,?,?,?,?,?,?,?)", rfnbr, danjutype, person, _
             zhangdanid, content, Format$(Now, "yyyy-MM-dd HH:mm:ss"), ddprintname, ddprnbr, ddxnbr, ddto)
        strtemp = excute(strsql)
        If strtemp <> "OK" Then
            print_danju = strtemp
            Exit Function
        End If
        print_danju = "OK"

    End Function

    ''' <summary>
    ''' Builds the next key for strTable: strPrefix followed by a number padded with zeros to
    ''' intLength digits, one above the largest existing key that starts with strPrefix. Table and
    ''' column names are spliced into the SQL text; only the like pattern is bound. When the query
    ''' fails or the part after the prefix is not a number, the result is error text instead of a
    ''' key.
    ''' </summary>
    Protected Function getMaxRfnum(ByVal strTable As String, ByVal strPKField As String, ByVal strPrefix As String, ByVal intLength As Integer) As String
    ''功能：获取一个最新的主键id
    ''参数：strTable是表名
    ''strPKField是主键名
    ''strPrefix 为前缀名，如KF,PRD,Cus,MO,ORD等，如果没有前缀名，可直接用空格
    ''intLength是流水号的总长度,如0001，就为4
        On Error GoTo errHandle

        Dim strSql As String
        Dim strRetCode As String
        Dim varRs() As DataRow
        Dim strList As String
        Dim li As Long
        Dim lInteger As Long


        ' The result starts as the bare prefix and is extended below in the empty case.
        getMaxRfnum = strPrefix
        strSql = params("select  max(" & strPKField & ") from " & strTable & " where " & strPKField & " like ?", strPrefix & "%")
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            getMaxRfnum = strRetCode
            Exit Function
        End If
        varRs = getrecordset1(strSql)
        ' max() over no matching rows still returns one row holding NULL, so varRs(0) exists and
        ' the NULL is treated as no key yet.
        If IsDBNull(varRs(0).Item(0)) Then
            strList = ""
        Else
            strList = Trim(varRs(0).Item(0))
        End If
        ' Empty case: intLength-1 zeros and a 1 follow the prefix, e.g. prefix dd with length 8
        ' gives dd00000001. A stored maximum of 0 is handled the same way.
        If strList = "" Or strList = "0" Then   '没有订单记录
            For li = 1 To intLength - 1
                getMaxRfnum = getMaxRfnum & "0"
            Next li
            getMaxRfnum = getMaxRfnum & "1"

        Else
                ' The prefix is cut by its length only: for prefix UD0001 and maximum UD0001007
                ' the rest is 007, CLng gives 7, plus one is 8, padding gives 008, result
                ' UD0001008. A non-numeric rest makes CLng raise and errHandle returns the error
                ' text.
                strList = Mid(strList, Len(strPrefix) + 1)
                lInteger = CLng(strList)
                strList = CStr(lInteger + 1)
            ' When the number already has intLength digits or more the loop runs zero times, so
            ' the key grows longer than intLength, e.g. 999 plus one gives 1000.
            For li = 1 To intLength - Len(strList)
                strList = "0" & strList
            Next li
                getMaxRfnum = strPrefix & strList
        End If
        Exit Function
errHandle:
        getMaxRfnum = Err.Description

    End Function

    ''' <summary>
    ''' Returns one more than the largest dehcnum among detail lines whose order, joined by
    ''' udrfnbr=deudnbr, has udday within the calendar day of date1; 1 when that day has none and -1
    ''' on any error. date1 must be text that CDate can read; it is rewritten as yyyy-MM-dd and
    ''' bounded from 0:00:00 to 23:59:59 of that day as text inside the SQL.
    ''' </summary>
    Public Function gethcnum(ByVal date1 As String) As Long
        On Error GoTo errhandler
        Dim dr() As DataRow
        Dim strSql As String
        gethcnum = -1
        strSql = "select  max(dehcnum) from brinotia_dingdan,brinotia_detail where udrfnbr=deudnbr and udday>='" & Format(CDate(date1), "yyyy-MM-dd") & " 0:00:00' and udday<='" & Format(CDate(date1), "yyyy-MM-dd") & " 23:59:59'"
        ' No excuterecordset check here: a failing query makes getrecordset1 raise on the missing
        ' table, and errhandler turns that into -1.
        dr = getrecordset1(strSql)
        If IsDBNull(dr(0).Item(0)) Then
            gethcnum = 1
        Else
            ' The addition is done on the database value before CLng, e.g. a stored maximum of 7
            ' returns 8.
            gethcnum = CLng(dr(0).Item(0) + 1)
        End If
        Exit Function
errhandler:
        gethcnum = -1
    End Function

    ''' <summary>
    ''' Reads the database server's clock with select sysdate() and formats it as yyyy-MM-dd
    ''' HH:mm:ss. There is no error handler, so a failed query or empty result raises to the caller,
    ''' e.g. into fasong's errhandler.
    ''' </summary>
    Public Function getsysdate() As String
        Dim dr() As DataRow
        Dim strSql As String
        strSql = "select sysdate()"
        dr = getrecordset1(strSql)
        getsysdate = Format(dr(0).Item(0), "yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Doubles each single quote and each backslash so the value can stand between single quotes in
    ''' SQL text; every other character passes unchanged. At each special character it copies the
    ''' stretch from previous up to and including that character, then adds the character once more.
    ''' Example: a'b\c gives a''b\\c, writing a' plus ' at the quote, b\ plus \ at the backslash,
    ''' and the tail c after the loop. An empty value gives an empty result.
    ''' </summary>
    Protected Function filter(ByVal value As String) As String
        '' 用于过滤所有的单引号'和back slashes\ 
        Dim oldstr As String
        Dim i As Long
        Dim previous As Long
        Dim strtemp As String
        Dim newstr As String

        newstr = ""
        strtemp = value
        previous = 1
        For i = 1 To Len(strtemp)
            oldstr = Mid(strtemp, i, 1)
            Select Case oldstr
                Case "'"
                    newstr = newstr & Mid(strtemp, previous, i - previous + 1) & "'"
                    previous = i + 1
                Case "\"
                    newstr = newstr & Mid(strtemp, previous, i - previous + 1) & "\"
                    previous = i + 1
            End Select
        Next
        ' Appends what follows the last special character; when the value ends with one, previous
        ' is Len+1, the length is 0 and nothing is added.
        newstr = newstr & Mid(strtemp, previous, Len(strtemp) - previous + 1)
        filter = newstr
    End Function

    ''' <summary>
    ''' Trims spaces at both ends and shrinks each run of inner spaces to a single space. strtemp is
    ''' a flag: T means the next space may be written, F that one was just written, and any other
    ''' character sets it back to T. Example: the text [  a   b  ] becomes [a b]. Only the space
    ''' character is treated this way; tabs and other whitespace pass through.
    ''' </summary>
    Protected Function guolv(ByVal value As String) As String
        '过滤掉多的空格
        Dim flag As String
        Dim s As String
        Dim l As Integer
        Dim i As Integer
        Dim newstr As String
        Dim str As String
        Dim strtemp As String

        newstr = ""
        strtemp = "T"
        str = Trim(value)
        For i = 1 To Len(str)
            ' The first character is copied without the space test; after Trim it cannot be a
            ' space, and an empty text never enters the loop.
            If i = 1 Then
                newstr = Mid(str, i, 1)
            Else
                s = Mid(str, i, 1)
                If s = " " Then
                    If strtemp = "T" Then
                        newstr = newstr & s
                        strtemp = "F"
                    End If
                Else
                    newstr = newstr & s

                    If strtemp = "F" Then
                        strtemp = "T"
                    End If
                End If
            End If
        Next
        guolv = newstr
    End Function

    ''' <summary>
    ''' Maps each SQL text returned by params to the values for its ? markers in order. Entries are
    ''' keyed by the whole text, never removed, and live as long as this Service instance. A later
    ''' params call that yields exactly the same text replaces the earlier values, so each statement
    ''' must be run before the same text is built again with other values, as the loops in cuicai
    ''' and fasong do.
    ''' </summary>
    Private sqlvalues As New Dictionary(Of String, Object())

    ''' <summary>
    ''' Rebuilds strsql around its ? markers and records the values for bind. Because the text is
    ''' split at every ?, it must contain no ? other than markers, not even inside a quoted literal,
    ''' and values needs at least one entry per marker or values(i-1) is out of range. Example: "...
    ''' deudnbr=? and derfnbr in (?)" with UD1 and ids("'a','b'") returns "... deudnbr=? and derfnbr
    ''' in (?,?)" and stores UD1, a, b.
    ''' </summary>
    Protected Function params(ByVal strsql As String, ByVal ParamArray values() As Object) As String
        '为语句记下它各个?的值，excute、excuterecordset、getrecordset和getrecordset_t执行这条语句时依次绑定上去
        '值是id数组（ids的结果）时，它的?展开成每个id一个?
        Dim parts() As String
        Dim list As New List(Of Object)
        Dim marks As String
        Dim value As Object
        Dim i As Long
        ' A text with n markers splits into n+1 parts; part 0 comes before the first marker and
        ' part i follows marker i.
        parts = Split(strsql, "?")
        strsql = parts(0)
        For i = 1 To parts.GetUpperBound(0)
            ' A String() value stands for a list: marks gets ",?" per element and Mid(marks, 2)
            ' drops the leading comma. ids never returns an empty array, because Split of empty
            ' text yields one empty element, so a list always produces at least one marker.
            If TypeOf values(i - 1) Is String() Then
                marks = ""
                For Each value In values(i - 1)
                    marks = marks & ",?"
                    list.Add(value)
                Next
                strsql = strsql & Mid(marks, 2) & parts(i)
            Else
                list.Add(values(i - 1))
                strsql = strsql & "?" & parts(i)
            End If
        Next
        ' The rebuilt text, not the input, is the key, so bind finds these values only when
        ' CommandText is set to exactly the returned string.
        sqlvalues(strsql) = list.ToArray()
        params = strsql
    End Function

    ''' <summary>
    ''' Adds one parameter per recorded value, in recorded order and with an empty name; the ODBC
    ''' provider matches ? markers by position, so the order in sqlvalues is the binding order. A
    ''' text with no entry gets no parameters.
    ''' </summary>
    Protected Sub bind(ByVal cm As OdbcCommand)
        '把params为这条语句记下的值依次绑定到它的?上
        Dim value As Object
        If sqlvalues.ContainsKey(cm.CommandText) Then
            For Each value In sqlvalues(cm.CommandText)
                cm.Parameters.AddWithValue("", value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Splits a comma-separated id list, trims each item and removes one pair of enclosing single
    ''' quotes when an item starts and ends with a quote and is longer than one character. This is
    ''' the form the print paths write as job content, 'D1','D2', which gives D1 and D2. A lone
    ''' quote stays as it is, an id containing a comma cannot be expressed, and quotes doubled
    ''' inside an item stay doubled.
    ''' </summary>
    Protected Function ids(ByVal list As String) As String()
        '把'UD0001001','UD0001002'这样的id列表拆成各个id
        Dim items() As String
        Dim i As Long
        items = Split(list, ",")
        For i = 0 To items.GetUpperBound(0)
            items(i) = Trim(items(i))
            If Len(items(i)) > 1 And Left(items(i), 1) = "'" And Right(items(i), 1) = "'" Then
                items(i) = Mid(items(i), 2, Len(items(i)) - 2)
            End If
        Next
        ids = items
    End Function

    ''' <summary>
    ''' Adds product spid to order zhangdanid as a new brinotia_detail line, then one more line for
    ''' each brinotia_tcmx row whose tcspnbr is spid, each with its own product, unit, price and
    ''' tcmany quantity. Amounts are price times quantity, e.g. price 12.5 and spmany 2 store 25 in
    ''' dejine and dezhjine. spmany must be numeric text, since CDbl raises otherwise and there is
    ''' no error handler. Lines inserted before a failure remain.
    ''' </summary>
    <WebMethod()> _
        Public Function daincai(ByVal zhangdanid As String, ByVal spid As String, ByVal spname As String, ByVal spmany As String, ByVal spunit As String, ByVal userid As String, ByVal username As String) As String
        Dim strtemp As String
        Dim rfnbr As String
        ' The key is drawn before the price lookup and used by the first insert; each later line
        ' draws its own key right before its insert, so for order UD0001 the keys run on, e.g.
        ' UD0001004 then UD0001005.
        rfnbr = getMaxRfnum("brinotia_detail", "derfnbr", zhangdanid, 3)
        Dim strsql As String
        Dim strtest As String
        Dim spprice As Double
        Dim dr() As DataRow
        Dim j As Long

        strsql = params("select spprice from brinotia_sp where sprfnbr=?", spid)
        strtest = excuterecordset(strsql)
        If strtest <> "OK" Then
            daincai = strtest
            Exit Function
        End If
        dr = getrecordset1(strsql)
        ' An unknown spid is not rejected: the price falls back to 0 and the line is still
        ' inserted with amount 0.
        If dr.GetLength(0) > 0 Then
            spprice = dr(0).Item("spprice")
        Else
            spprice = 0
        End If


        ' New lines start with dechuda 未打印 and decdflag 未存, the states that the print paths and
        ' fasong select on later; this first line gets blank deczyid and deczyname, while the loop
        ' below records userid and username.
        strsql = params("insert into brinotia_detail(derfnbr,deudnbr,despnbr,despname,dekouwei,dezuofa,dejiajia,demany,deprice,dejine,deunit,dechuda,dezhjine,deqcflag,dezkl,decdflag,deczyid,deczyname,depdahcflag)values(?,?," & _
            "?,?,'','',0,?,?,?" & _
            ",?,'未打印',?" & _
            ",'叫起',100,'未存','','','未划')", rfnbr, zhangdanid, spid, spname, spmany, spprice, spprice * CDbl(spmany), spunit, spprice * CDbl(spmany))
        strtest = excute(strsql)
        If strtest <> "OK" Then
            daincai = strtest
            Exit Function
        End If

        strsql = params("select sprfnbr,spname_cn,spunit,spprice,tcmany from brinotia_sp,brinotia_tcmx where sprfnbr=tcmxnbr and tcspnbr=? order by tcrfnbr", spid)
        strtest = excuterecordset(strsql)
        If strtest <> "OK" Then
            daincai = strtest
            Exit Function
        End If
        dr = getrecordset1(strsql)
        ' Each component line takes price and quantity from the joined row, e.g. spprice 8 and
        ' tcmany 3 give 24.
        For j = 0 To dr.GetUpperBound(0)
            rfnbr = getMaxRfnum("brinotia_detail", "derfnbr", zhangdanid, 3)
            strsql = params("insert into brinotia_detail(derfnbr,deudnbr,despnbr,despname,dekouwei,dezuofa,dejiajia,demany,deprice,dejine,deunit,dechuda,dezhjine,deqcflag,dezkl,decdflag,deczyid,deczyname,depdahcflag)values(" & _
                "?,?,?,?,'','',0," & _
                "?,?," & _
                "?,?,'未打印'," & _
                "?,'叫起',100,'未存',?,?,'未划')", rfnbr, zhangdanid, dr(j).Item("sprfnbr"), dr(j).Item("spname_cn"), dr(j).Item("tcmany"), dr(j).Item("spprice"), _
                dr(j).Item("spprice") * dr(j).Item("tcmany"), dr(j).Item("spunit"), dr(j).Item("spprice") * dr(j).Item("tcmany"), userid, username)
            strtemp = excute(strsql)
            If strtemp <> "OK" Then
                daincai = strtemp
                Exit Function
            End If
        Next
        daincai = "OK"
    End Function

    ''' <summary>
    ''' Returns a DataSet with two tables in fixed positions: table 0 holds the brinotia_dingdan
    ''' header of zhangdanid, table 1 its brinotia_detail lines whose deutnbr is null, ordered by
    ''' derfnbr. getrecordset_t hands back a table even when its query fails, so both positions
    ''' always exist and a failed query shows up as an empty or partial table.
    ''' </summary>
    <WebMethod()> _
    Public Function getdingdan(ByVal zhangdanid As String) As DataSet
        Dim ds As DataSet
        ds = New DataSet
        Dim strsql As String
        strsql = params("select udrfnbr,udwaiter,udnumber,uddesc,udysjine,udzhjine,udzkl,udday,uddcczy from brinotia_dingdan where  udrfnbr=?", zhangdanid)
        ds.Tables.Add(getrecordset_t(strsql))

        ' Lines with a deutnbr set are left out of table 1.
        strsql = "select derfnbr, despnbr,despname,deunit,deprice,demany,dezhjine,deqcflag,dejine,dekouwei,dezuofa,dejiajia,dechuda,decdflag,dezsnbr,depdahcflag,dezkl,demany2,deunit2,deczyname from brinotia_detail where deudnbr='" & filter(zhangdanid) & "' and deutnbr is null order by derfnbr"
        ds.Tables.Add(getrecordset_t(strsql))
        getdingdan = ds
    End Function



    ''' <summary>
    ''' Saves udnumber, udwaiter and uddesc of order zhangdanid and sets udflag to 存单, one of the
    ''' two flags (with 进行中) that pintai, ht, zt, dpzt and fasong treat as an open order. The result
    ''' is "OK" even when no order has that id, because excute does not report the affected count.
    ''' </summary>
    <WebMethod()> _
    Public Function baocunzhangdan(ByVal taiid As String, ByVal zhangdanid As String, ByVal udwaiter As String, ByVal udnumber As String, _
                                   ByVal uddesc As String, ByVal prrfnbr As String, ByVal username As String) As String

        On Error GoTo errhandler
        Dim strSql As String
        Dim strRetCode As String
        strSql = params("update brinotia_dingdan set udnumber=?, udwaiter=?,uddesc=?,udflag='存单' where udrfnbr=?", udnumber, udwaiter, uddesc, zhangdanid)
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            baocunzhangdan = strRetCode
            Exit Function
        End If


        baocunzhangdan = "OK"
        Exit Function
errhandler:
        baocunzhangdan = Err.Description
    End Function

    ''' <summary>
    ''' Queues 催菜单 jobs for the lines named in dddesc1, a quoted comma-separated list that ids
    ''' splits, of order zhangdanid. The brinotia_dfcrelation row named 催菜单 switches three kinds of
    ''' job, each on when its trimmed value is 是: dfcbddy gives one job on the caller's printer,
    ''' dfcchuda one job per brinotia_fkf row, dfcccbda one per brinotia_ccb row. Without that row a
    ''' message asks for the print type to be defined. Jobs already queued stay queued when a later
    ''' step fails.
    ''' </summary>
    <WebMethod()> _
    Public Function cuicai(ByVal dddesc1 As String, ByVal taiid As String, ByVal zhangdanid As String, ByVal printer As String, ByVal username As String) As String
        On Error GoTo errhandler
        Dim cbdy, cbxycs, cbck, dybddy, jchuda, jcccbda, jcbddy As String
        Dim ccbstr, fkstr, ddesc As String
        Dim strimgd, strimgd1, strccb, strfk, strtotal As String

        strimgd = ""
        strimgd1 = ""
        strccb = ""
        strfk = ""
        strtotal = ""

        cbdy = ""
        cbxycs = ""
        cbck = ""
        dybddy = ""

        jchuda = ""
        jcccbda = ""
        jcbddy = ""

        ccbstr = ""
        fkstr = ""
        ddesc = ""

        Dim i, j As Long
        Dim dr, dr1 As DataRow()
        Dim strSql As String
        Dim strRetCode As String
        '获取基础单据设置
        strSql = "select * from brinotia_dfcrelation where dfcdjname='催菜单'"
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            cuicai = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)
        dybddy = ""
        If dr.GetLength(0) > 0 Then
            jchuda = Trim(dr(0).Item("dfcchuda"))
            jcccbda = Trim(dr(0).Item("dfcccbda"))
            jcbddy = Trim(dr(0).Item("dfcbddy"))
        Else
            cuicai = "请先到基础数据管理系统定义催菜单的打印类型!"
            Exit Function
        End If
        ' When printer is the word anquyu it is replaced by syprnbr of the brinotia_sy row that
        ' the brinotia_th row taiid names through thsynbr. If no such row exists, dr(0) raises and
        ' errhandler returns the error text.
        If printer = "anquyu" Then
            strSql = params("select syprnbr from brinotia_sy where syrfnbr=(select distinct thsynbr from brinotia_th where thrfnbr=?)", taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                cuicai = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            printer = Trim(dr(0).Item(0))
        End If


        If jcbddy = "是" Then
            ' Binding zhangdanid beside the expanded id list keeps only ids that belong to this
            ' order.
            strSql = params("select derfnbr from brinotia_detail where deudnbr=? and derfnbr in (?)", zhangdanid, ids(dddesc1))
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                cuicai = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            dybddy = ""
            For i = 0 To dr.GetUpperBound(0)
                ' Each id is passed through filter and quoted, then the trailing comma is cut, so
                ' D1 and D2 give 'D1','D2', the same form ids reads.
                dybddy = dybddy & "'" & filter(dr(i).Item(0)) & "',"
            Next
            ' When none of the requested ids belongs to the order no local job is queued and the
            ' method goes on.
            If Len(dybddy) > 0 Then
                dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                strRetCode = print_danju(("催菜单"), username, zhangdanid, dybddy, ("") _
                        , printer, "", "")
                If strRetCode <> "OK" Then
                    cuicai = strRetCode
                    Exit Function
                End If
            End If
        End If

        If jchuda = "是" Then
            ' brinotia_fkf rows qualify when brinotia_sfrelation links them to the spusnbr of a
            ' requested line's product and brinotia_syfrelation links them to the thsynbr of the
            ' brinotia_th row taiid; a brinotia_fkf row outside that group gets no job even if it
            ' is linked to the product.
            strSql = params("select fkrfnbr,fkname,fkprnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=? and derfnbr in(?))) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))", zhangdanid, ids(dddesc1), taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                cuicai = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)

            For i = 0 To dr.GetUpperBound(0)
                ' For each brinotia_fkf row the requested ids are narrowed to lines whose product
                ' maps to it, so a mixed request splits into one job per row, e.g. two lines for
                ' K1 and one for K2 give a two-id job and a one-id job.
                strSql = params("select derfnbr from brinotia_detail where deudnbr=? and derfnbr in (?) and despnbr in (select sprfnbr from brinotia_sp where spusnbr in (select sfusnbr from brinotia_sfrelation where sffknbr=?))", zhangdanid, ids(dddesc1), dr(i).Item("fkrfnbr"))
                strRetCode = excuterecordset(strSql)
                If strRetCode <> "OK" Then
                    cuicai = strRetCode
                    Exit Function
                End If
                dr1 = getrecordset1(strSql)
                dybddy = ""
                For j = 0 To dr1.GetUpperBound(0)
                    dybddy = dybddy & "'" & filter(dr1(j).Item(0)) & "',"
                Next
                If Len(dybddy) > 0 Then
                    dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                    ' The job stores the row's printer fkprnbr, its key fkrfnbr in the group
                    ' column and fkname as the target.
                    strRetCode = print_danju("催菜单", username, zhangdanid, dybddy, _
                                          "", dr(i).Item("fkprnbr"), dr(i).Item("fkrfnbr"), dr(i).Item("fkname"))
                    If strRetCode <> "OK" Then
                        cuicai = strRetCode
                        Exit Function
                    End If
                End If
            Next
        End If

        If jcccbda = "是" Then
            ' brinotia_ccb rows are reached from the same qualifying brinotia_fkf rows through
            ' brinotia_ckrelation, ckfknbr to ckccbnbr.
            strSql = params("select ccbrfnbr,ccbname,ccbprnbr,ccbprname from brinotia_ccb where ccbrfnbr in (select ckccbnbr from brinotia_ckrelation where ckfknbr in (select fkrfnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=? and derfnbr in (?))) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))))", zhangdanid, ids(dddesc1), taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                cuicai = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)
                ' A line belongs to a brinotia_ccb row when its product maps to any brinotia_fkf
                ' row linked to it, so one line can appear in both a brinotia_fkf job and a
                ' brinotia_ccb job.
                strSql = params("select derfnbr from brinotia_detail where deudnbr=? and derfnbr in (?) and despnbr in (select sprfnbr from brinotia_sp where spusnbr in (select sfusnbr from brinotia_sfrelation where sffknbr in(select ckfknbr from brinotia_ckrelation where ckccbnbr=?)))", zhangdanid, ids(dddesc1), dr(i).Item("ccbrfnbr"))
                strRetCode = excuterecordset(strSql)
                If strRetCode <> "OK" Then
                    cuicai = strRetCode
                    Exit Function
                End If
                dr1 = getrecordset1(strSql)
                dybddy = ""
                For j = 0 To dr1.GetUpperBound(0)
                    dybddy = dybddy & "'" & filter(dr1(j).Item(0)) & "',"
                Next
                If Len(dybddy) > 0 Then
                    dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                    strRetCode = print_danju("催菜单", username, zhangdanid, dybddy, _
                                           "", dr(i).Item("ccbprnbr"), dr(i).Item("ccbrfnbr"), dr(i).Item("ccbname"))
                    If strRetCode <> "OK" Then
                        cuicai = strRetCode
                        Exit Function
                    End If
                End If
            Next
        End If
        cuicai = "OK"
        Exit Function
errhandler:
        cuicai = Err.Description

    End Function

    ''' <summary>
    ''' Same three-branch queueing as cuicai, driven by the brinotia_dfcrelation row named 重送厨 and
    ''' labelling the jobs 重送厨. At the end the requested lines of the order are set to dechuda 已打印;
    ''' that update is reached only when every queue step returned "OK", because each failure
    ''' returns first.
    ''' </summary>
    <WebMethod()> _
    Public Function chongsongchu(ByVal taiid As String, ByVal zhangdanid As String, ByVal dddesc1 As String, ByVal printer As String, ByVal username As String) As String
        On Error GoTo errhandler
        Dim cbdy, cbxycs, cbck, dybddy, jchuda, jcccbda, jcbddy As String
        Dim ccbstr, fkstr, ddesc As String
        Dim strimgd, strimgd1, strccb, strfk, strtotal As String

        strimgd = ""
        strimgd1 = ""
        strccb = ""
        strfk = ""
        strtotal = ""

        cbdy = ""
        cbxycs = ""
        cbck = ""
        dybddy = ""

        jchuda = ""
        jcccbda = ""
        jcbddy = ""

        ccbstr = ""
        fkstr = ""
        ddesc = ""

        Dim i, j As Long
        Dim dr, dr1 As DataRow()
        Dim strSql As String
        Dim strRetCode As String
        '获取基础单据设置
        strSql = "select * from brinotia_dfcrelation where dfcdjname='重送厨'"
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            chongsongchu = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)
        dybddy = ""
        If dr.GetLength(0) > 0 Then
            jchuda = Trim(dr(0).Item("dfcchuda"))
            jcccbda = Trim(dr(0).Item("dfcccbda"))
            jcbddy = Trim(dr(0).Item("dfcbddy"))
        Else
            chongsongchu = "请先到基础数据管理系统定义重送厨的打印类型！"
            Exit Function
        End If
        ' Same anquyu lookup as in cuicai, starting from the brinotia_th row taiid.
        If printer = "anquyu" Then
            strSql = params("select syprnbr from brinotia_sy where syrfnbr=(select distinct thsynbr from brinotia_th where thrfnbr=?)", taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                chongsongchu = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            printer = Trim(dr(0).Item(0))
        End If


        If jcbddy = "是" Then
            ' As in cuicai, the local job lists only requested ids that belong to zhangdanid.
            strSql = params("select derfnbr from brinotia_detail where deudnbr=? and derfnbr in (?)", zhangdanid, ids(dddesc1))
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                chongsongchu = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            dybddy = ""
            For i = 0 To dr.GetUpperBound(0)
                dybddy = dybddy & "'" & filter(dr(i).Item(0)) & "',"
            Next
            If Len(dybddy) > 0 Then
                dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                strRetCode = print_danju(("重送厨"), username, zhangdanid, dybddy, _
                                    "", printer, "", "")


                If strRetCode <> "OK" Then
                    chongsongchu = strRetCode
                    Exit Function
                End If
            End If
        End If

        If jchuda = "是" Then
            ' One job per brinotia_fkf row linked both to a requested line's product and to the
            ' group of taiid, listing only that row's lines.
            strSql = params("select fkrfnbr,fkname,fkprnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=? and derfnbr in(?))) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))", zhangdanid, ids(dddesc1), taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                chongsongchu = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)

            For i = 0 To dr.GetUpperBound(0)

                strSql = params("select derfnbr from brinotia_detail where deudnbr=? and derfnbr in (?) and despnbr in (select sprfnbr from brinotia_sp where spusnbr in (select sfusnbr from brinotia_sfrelation where sffknbr=?))", zhangdanid, ids(dddesc1), dr(i).Item("fkrfnbr"))
                strRetCode = excuterecordset(strSql)
                If strRetCode <> "OK" Then
                    chongsongchu = strRetCode
                    Exit Function
                End If
                dr1 = getrecordset1(strSql)
                dybddy = ""
                For j = 0 To dr1.GetUpperBound(0)
                    dybddy = dybddy & "'" & filter(dr1(j).Item(0)) & "',"
                Next
                If Len(dybddy) > 0 Then
                    dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                    strRetCode = print_danju("重送厨", username, zhangdanid, dybddy, _
                                          "", dr(i).Item("fkprnbr"), dr(i).Item("fkrfnbr"), dr(i).Item("fkname"))
                    If strRetCode <> "OK" Then
                        chongsongchu = strRetCode
                        Exit Function
                    End If
                End If
            Next
        End If

        If jcccbda = "是" Then
            ' One job per brinotia_ccb row reached from those brinotia_fkf rows, listing the lines
            ' mapped to it.
            strSql = params("select ccbrfnbr,ccbname,ccbprnbr,ccbprname from brinotia_ccb where ccbrfnbr in (select ckccbnbr from brinotia_ckrelation where ckfknbr in (select fkrfnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=? and derfnbr in (?))) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))))", zhangdanid, ids(dddesc1), taiid)

            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                chongsongchu = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)

                strSql = params("select derfnbr from brinotia_detail where deudnbr=? and derfnbr in (?) and despnbr in (select sprfnbr from brinotia_sp where spusnbr in (select sfusnbr from brinotia_sfrelation where sffknbr in(select ckfknbr from brinotia_ckrelation where ckccbnbr=?)))", zhangdanid, ids(dddesc1), dr(i).Item("ccbrfnbr"))
                strRetCode = excuterecordset(strSql)
                If strRetCode <> "OK" Then
                    chongsongchu = strRetCode
                    Exit Function
                End If
                dr1 = getrecordset1(strSql)
                dybddy = ""
                For j = 0 To dr1.GetUpperBound(0)
                    dybddy = dybddy & "'" & filter(dr1(j).Item(0)) & "',"
                Next
                If Len(dybddy) > 0 Then
                    dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                    strRetCode = print_danju("重送厨", username, zhangdanid, dybddy, _
                                           "", dr(i).Item("ccbprnbr"), dr(i).Item("ccbrfnbr"), dr(i).Item("ccbname"))
                    If strRetCode <> "OK" Then
                        chongsongchu = strRetCode
                        Exit Function
                    End If
                End If
            Next
        End If
        ' Runs after all jobs, so later selects on dechuda 未打印 skip these lines; ids outside the
        ' order are unaffected because deudnbr is bound too.
        strSql = params("update brinotia_detail set dechuda='已打印' where deudnbr=? and derfnbr in (?)", zhangdanid, ids(dddesc1))
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            chongsongchu = strRetCode
            Exit Function
        End If
        chongsongchu = "OK"
        Exit Function
errhandler:
        chongsongchu = Err.Description
    End Function
    ''' <summary>
    ''' Queues 取消菜单 jobs for every line of order zhangdanid that has a deutnbr and is still dechuda
    ''' 未打印, with no id list from the caller, then marks those lines 已打印. The three job kinds follow
    ''' the brinotia_dfcrelation row named 取消菜单 as in cuicai. After a successful call no line
    ''' matches the condition any more, so an immediate second call queues nothing.
    ''' </summary>
    <WebMethod()> _
        Public Function quxiao(ByVal taiid As String, ByVal zhangdanid As String, ByVal printer As String, ByVal username As String) As String
        On Error GoTo errhandler
        Dim cbdy, cbxycs, cbck, dybddy, jchuda, jcccbda, jcbddy As String
        Dim ccbstr, fkstr, ddesc As String
        Dim strimgd, strimgd1, strccb, strfk, strtotal As String

        strimgd = ""
        strimgd1 = ""
        strccb = ""
        strfk = ""
        strtotal = ""

        cbdy = ""
        cbxycs = ""
        cbck = ""
        dybddy = ""

        jchuda = ""
        jcccbda = ""
        jcbddy = ""

        ccbstr = ""
        fkstr = ""
        ddesc = ""

        Dim i, j As Long
        Dim dr, dr1 As DataRow()
        Dim strSql As String
        Dim strRetCode As String
        '获取基础单据设置
        strSql = "select * from brinotia_dfcrelation where dfcdjname='取消菜单'"
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            quxiao = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)

        If dr.GetLength(0) > 0 Then
            jchuda = Trim(dr(0).Item("dfcchuda"))
            jcccbda = Trim(dr(0).Item("dfcccbda"))
            jcbddy = Trim(dr(0).Item("dfcbddy"))
        Else
            quxiao = "请先到基础数据管理系统定义取消菜单的打印类型！"
            Exit Function

        End If
        If printer = "anquyu" Then
            strSql = params("select syprnbr from brinotia_sy where syrfnbr=(select distinct thsynbr from brinotia_th where thrfnbr=?)", taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                quxiao = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            printer = Trim(dr(0).Item(0))

        End If


        If jcbddy = "是" Then
            ' deutnbr is not null picks the lines this method handles, the opposite of getdingdan,
            ' ht and fasong, which take lines where it is null.
            strSql = params("select derfnbr from brinotia_detail where deudnbr=? and dechuda='未打印' and deutnbr is not null", zhangdanid)


            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                quxiao = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            dybddy = ""
            For i = 0 To dr.GetUpperBound(0)
                dybddy = dybddy & "'" & filter(dr(i).Item(0)) & "',"
            Next
            If Len(dybddy) > 0 Then
                dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                strRetCode = print_danju(("取消菜单"), username, zhangdanid, dybddy, _
                                    "", printer, "", "")


                If strRetCode <> "OK" Then
                    quxiao = strRetCode
                    Exit Function
                End If
            End If
        End If

        If jchuda = "是" Then
            ' Same brinotia_fkf selection as in cuicai, but fed by the unprinted lines that have a
            ' deutnbr instead of a caller's list.
            strSql = params("select fkrfnbr,fkname,fkprnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=? and dechuda='未打印' and deutnbr is not null)) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))", zhangdanid, taiid)


            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                quxiao = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)

            For i = 0 To dr.GetUpperBound(0)

                strSql = params("select derfnbr from brinotia_detail where deudnbr=? and dechuda='未打印' and deutnbr is not null and despnbr in (select sprfnbr from brinotia_sp where spusnbr in (select sfusnbr from brinotia_sfrelation where sffknbr=?))", zhangdanid, dr(i).Item("fkrfnbr"))

                strRetCode = excuterecordset(strSql)
                If strRetCode <> "OK" Then
                    quxiao = strRetCode
                    Exit Function
                End If
                dr1 = getrecordset1(strSql)
                dybddy = ""
                For j = 0 To dr1.GetUpperBound(0)
                    dybddy = dybddy & "'" & filter(dr1(j).Item(0)) & "',"
                Next
                If Len(dybddy) > 0 Then
                    dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                    strRetCode = print_danju("取消菜单", username, zhangdanid, dybddy, _
                                          "", dr(i).Item("fkprnbr"), dr(i).Item("fkrfnbr"), dr(i).Item("fkname"))
                    If strRetCode <> "OK" Then
                        quxiao = strRetCode
                        Exit Function
                    End If
                End If
            Next
        End If

        If jcccbda = "是" Then
            ' Same brinotia_ccb selection, fed by the same unprinted lines with a deutnbr.
            strSql = params("select ccbrfnbr,ccbname,ccbprnbr,ccbprname from brinotia_ccb where ccbrfnbr in (select ckccbnbr from brinotia_ckrelation where ckfknbr in (select fkrfnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=? and dechuda='未打印' and deutnbr is not null)) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))))", zhangdanid, taiid)


            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                quxiao = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)

                strSql = params("select derfnbr from brinotia_detail where deudnbr=? and dechuda='未打印' and deutnbr is not null and despnbr in (select sprfnbr from brinotia_sp where spusnbr in (select sfusnbr from brinotia_sfrelation where sffknbr in(select ckfknbr from brinotia_ckrelation where ckccbnbr=?)))", zhangdanid, dr(i).Item("ccbrfnbr"))
                strRetCode = excuterecordset(strSql)
                If strRetCode <> "OK" Then
                    quxiao = strRetCode
                    Exit Function
                End If
                dr1 = getrecordset1(strSql)
                dybddy = ""
                For j = 0 To dr1.GetUpperBound(0)
                    dybddy = dybddy & "'" & filter(dr1(j).Item(0)) & "',"
                Next
                If Len(dybddy) > 0 Then
                    dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                    strRetCode = print_danju("取消菜单", username, zhangdanid, dybddy, _
                                           "", dr(i).Item("ccbprnbr"), dr(i).Item("ccbrfnbr"), dr(i).Item("ccbname"))
                    If strRetCode <> "OK" Then
                        quxiao = strRetCode
                        Exit Function
                    End If
                End If
            Next
        End If
        ' The condition repeats the selection above, so only the lines just queued change; when a
        ' queue step failed the method returned earlier and they stay 未打印 for the next call.
        strSql = params("update brinotia_detail set dechuda='已打印' where deudnbr=? and dechuda='未打印' and deutnbr is not null ", zhangdanid)
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            quxiao = strRetCode
            Exit Function
        End If
        quxiao = "OK"
        Exit Function
errhandler:
        quxiao = Err.Description
    End Function


    ''' <summary>
    ''' Queues 叫起单 jobs for the listed lines exactly as cuicai does, driven by the
    ''' brinotia_dfcrelation row named 叫起单. Unlike chongsongchu it leaves dechuda unchanged, so the
    ''' lines still count as 未打印 for later printing.
    ''' </summary>
    <WebMethod()> _
        Public Function jiaoqi(ByVal dddesc1 As String, ByVal taiid As String, ByVal zhangdanid As String, ByVal printer As String, ByVal username As String) As String

        On Error GoTo errhandler
        Dim cbdy, cbxycs, cbck, dybddy, jchuda, jcccbda, jcbddy As String
        Dim ccbstr, fkstr, ddesc As String
        Dim strimgd, strimgd1, strccb, strfk, strtotal As String

        strimgd = ""
        strimgd1 = ""
        strccb = ""
        strfk = ""
        strtotal = ""

        cbdy = ""
        cbxycs = ""
        cbck = ""
        dybddy = ""

        jchuda = ""
        jcccbda = ""
        jcbddy = ""

        ccbstr = ""
        fkstr = ""
        ddesc = ""

        Dim i, j As Long
        Dim dr, dr1 As DataRow()
        Dim strSql As String
        Dim strRetCode As String
        '获取基础单据设置
        strSql = "select * from brinotia_dfcrelation where dfcdjname='叫起单'"
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            jiaoqi = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)
        dybddy = ""
        If dr.GetLength(0) > 0 Then
            jchuda = Trim(dr(0).Item("dfcchuda"))
            jcccbda = Trim(dr(0).Item("dfcccbda"))
            jcbddy = Trim(dr(0).Item("dfcbddy"))
        Else
            jiaoqi = "请先到基础数据管理系统定义叫起单的打印类型！"
            Exit Function
        End If
        ' Same anquyu lookup as in cuicai.
        If printer = "anquyu" Then
            strSql = params("select syprnbr from brinotia_sy where syrfnbr=(select distinct thsynbr from brinotia_th where thrfnbr=?)", taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                jiaoqi = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            printer = Trim(dr(0).Item(0))

        End If


        If jcbddy = "是" Then
            strSql = params("select derfnbr from brinotia_detail where deudnbr=? and derfnbr in (?)", zhangdanid, ids(dddesc1))

            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                jiaoqi = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            dybddy = ""
            For i = 0 To dr.GetUpperBound(0)
                dybddy = dybddy & "'" & filter(dr(i).Item(0)) & "',"
            Next
            If Len(dybddy) > 0 Then
                dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                strRetCode = print_danju(("叫起单"), username, zhangdanid, dybddy, _
                                    "", printer, "", "")


                If strRetCode <> "OK" Then
                    jiaoqi = strRetCode
                    Exit Function
                End If
            End If
        End If

        If jchuda = "是" Then
            strSql = params("select fkrfnbr,fkname,fkprnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=? and derfnbr in(?))) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))", zhangdanid, ids(dddesc1), taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                jiaoqi = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)

            For i = 0 To dr.GetUpperBound(0)

                strSql = params("select derfnbr from brinotia_detail where deudnbr=? and derfnbr in (?) and despnbr in (select sprfnbr from brinotia_sp where spusnbr in (select sfusnbr from brinotia_sfrelation where sffknbr=?))", zhangdanid, ids(dddesc1), dr(i).Item("fkrfnbr"))
                
                strRetCode = excuterecordset(strSql)
                If strRetCode <> "OK" Then
                    jiaoqi = strRetCode
                    Exit Function
                End If
                dr1 = getrecordset1(strSql)
                dybddy = ""
                For j = 0 To dr1.GetUpperBound(0)
                    dybddy = dybddy & "'" & filter(dr1(j).Item(0)) & "',"
                Next
                If Len(dybddy) > 0 Then
                    dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                    strRetCode = print_danju("叫起单", username, zhangdanid, dybddy, _
                                          "", dr(i).Item("fkprnbr"), dr(i).Item("fkrfnbr"), dr(i).Item("fkname"))
                    If strRetCode <> "OK" Then
                        jiaoqi = strRetCode
                        Exit Function
                    End If
                End If
            Next
        End If

        If jcccbda = "是" Then
            strSql = params("select ccbrfnbr,ccbname,ccbprnbr,ccbprname from brinotia_ccb where ccbrfnbr in (select ckccbnbr from brinotia_ckrelation where ckfknbr in (select fkrfnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=? and derfnbr in (?))) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))))", zhangdanid, ids(dddesc1), taiid)


            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                jiaoqi = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)

                strSql = params("select derfnbr from brinotia_detail where deudnbr=? and derfnbr in (?) and despnbr in (select sprfnbr from brinotia_sp where spusnbr in (select sfusnbr from brinotia_sfrelation where sffknbr in(select ckfknbr from brinotia_ckrelation where ckccbnbr=?)))", zhangdanid, ids(dddesc1), dr(i).Item("ccbrfnbr"))
                
                strRetCode = excuterecordset(strSql)
                If strRetCode <> "OK" Then
                    jiaoqi = strRetCode
                    Exit Function
                End If
                dr1 = getrecordset1(strSql)
                dybddy = ""
                For j = 0 To dr1.GetUpperBound(0)
                    dybddy = dybddy & "'" & filter(dr1(j).Item(0)) & "',"
                Next
                If Len(dybddy) > 0 Then
                    dybddy = Mid(dybddy, 1, Len(dybddy) - 1)
                    strRetCode = print_danju("叫起单", username, zhangdanid, dybddy, _
                                           "", dr(i).Item("ccbprnbr"), dr(i).Item("ccbrfnbr"), dr(i).Item("ccbname"))
                    If strRetCode <> "OK" Then
                        jiaoqi = strRetCode
                        Exit Function
                    End If
                End If
            Next
        End If
        jiaoqi = "OK"
        Exit Function
errhandler:
        jiaoqi = Err.Description

    End Function
    
    ''' <summary>
    ''' Reports which of fifteen numbered names under taiid have an open order: for i from 1 to 15
    ''' it looks for an order with udtwh taiid, udthtainum equal to udthtainum followed by i, and
    ''' udflag 进行中 or 存单. The answer is fifteen words joined by *, myRed for an open order and
    ''' myBlack otherwise, e.g. base A with an open order only on A2 gives myBlack*myRed*myBlack
    ''' followed by twelve more *myBlack.
    ''' </summary>
    <WebMethod()> _
        Public Function pintai(ByVal taiid As String, ByVal udthtainum As String) As String
        On Error GoTo errhandler
        Dim i As Long
        Dim dr() As DataRow
        Dim str, strtest, strRetCode As String
        str = ""
        For i = 1 To 15
            ' The number is appended as text, so base A is checked as A1 to A15, never A01.
            strtest = params("select * from brinotia_dingdan where udtwh=? and udthtainum=? and (udflag='进行中' or udflag='存单')", taiid, udthtainum & i)
            strRetCode = excuterecordset(strtest)
            If strRetCode <> "OK" Then
                pintai = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strtest)
            If dr.GetLength(0) > 0 Then
                ' Only the first word is written without a leading *, so a full answer has 14
                ' separators.
                If i = 1 Then
                    str = "myRed"
                Else
                    str = str & "*myRed"
                End If
            Else
                If i = 1 Then
                    str = "myBlack"
                Else
                    str = str & "*myBlack"
                End If
            End If
        Next
        pintai = str
        Exit Function
errhandler:
        pintai = Err.Description
    End Function

    ''' <summary>
    ''' Merges order htzhangdanid into zhangdanid: all of its detail lines move by rewriting
    ''' deudnbr, the emptied order gets udflag 合台 and a uddesc naming the target order, and a notice
    ''' naming both tables is queued as 合台通知 jobs. Afterwards the brinotia_th row httaiid becomes
    ''' thtaiweiflag 空台 if no open order is left on it. Each failure returns at once and leaves
    ''' earlier updates applied.
    ''' </summary>
    <WebMethod()> _
    Public Function ht(ByVal zhangdanid As String, ByVal username As String, ByVal printer As String, ByVal taiid As String, ByVal httainame As String, ByVal tainame As String, ByVal htzhangdanid As String, ByVal httaiid As String) As String


        On Error GoTo errhandler
        Dim jchuda, jcccbda, jcbddy As String
        Dim strimgd As String
        Dim strsc As String

        strimgd = ""
        jchuda = ""
        jcccbda = ""
        jcbddy = ""

        Dim i, j As Long
        Dim dr, dr1 As DataRow()
        Dim strSql As String
        Dim strRetCode As String

        ' Every line of htzhangdanid moves, whatever its deutnbr; only the notice queries below
        ' restrict to deutnbr is null.
        strSql = params("update brinotia_detail set deudnbr =?  where deudnbr=?", zhangdanid, htzhangdanid)
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            ht = strRetCode
            Exit Function
        End If

        ' Flag 合台 takes the source order out of the open set (进行中 or 存单) that the check at the end
        ' counts.
        strSql = params("update brinotia_dingdan set udflag='合台',uddesc=? where udrfnbr=?", "合台单号：" & zhangdanid, htzhangdanid)
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            ht = strRetCode
            Exit Function
        End If

        strimgd = httainame & "台位的客人已合台至" & tainame & "台位"

        strSql = "select * from brinotia_dfcrelation where dfcdjname='合台通知'"
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            ht = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)

        ' A missing 合台通知 row is not an error here, unlike cuicai: the three flags stay empty and
        ' no job is queued. The values are compared without Trim, so a stored value with spaces
        ' around 是 leaves its branch off.
        If dr.GetLength(0) > 0 Then
            jchuda = dr(0).Item("dfcchuda")
            jcccbda = dr(0).Item("dfcccbda")
            jcbddy = dr(0).Item("dfcbddy")

        End If
        If printer = "anquyu" Then
            strSql = params("select syprnbr from brinotia_sy where syrfnbr=(select distinct thsynbr from brinotia_th where thrfnbr=?)", taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                ht = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            printer = Trim(dr(0).Item(0))
        End If
        '出厨打部分
        If jchuda = "是" Then
            ' brinotia_fkf rows are chosen from the lines now on zhangdanid, which include the
            ' merged ones, and from the group of taiid; each gets the same notice text, not an id
            ' list.
            strSql = params("select fkrfnbr,fkname,fkprnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=?  and deutnbr is null)) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))", zhangdanid, taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                ht = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)
                strRetCode = print_danju(("合台通知"), username, zhangdanid, strimgd, _
               ("") _
                                             , dr(i).Item("fkprnbr"), dr(i).Item("fkrfnbr"), dr(i).Item("fkname"))
                If strRetCode <> "OK" Then
                    ht = strRetCode
                    Exit Function
                End If
            Next
        End If
        '出出厨打部分
        If jcccbda = "是" Then

            ' brinotia_ccb rows are chosen the same way through brinotia_ckrelation and get the
            ' same notice text.
            strSql = params("select ccbrfnbr,ccbname,ccbprnbr,ccbprname from brinotia_ccb where ccbrfnbr in (select ckccbnbr from brinotia_ckrelation where ckfknbr in (select fkrfnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=? and deutnbr is null)) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))))", zhangdanid, taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                ht = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)
                strRetCode = print_danju(("合台通知"), username, zhangdanid, strimgd, _
                ("") _
                                             , dr(i).Item("ccbprnbr"), dr(i).Item("ccbrfnbr"), dr(i).Item("ccbname"))
                If strRetCode <> "OK" Then
                    ht = strRetCode
                    Exit Function
                End If
            Next
        End If

        '本地打印部分
        If jcbddy = "是" Then
            ' The local job goes to the resolved printer with 本地合台通知单 in both the group and the
            ' target column.
            strRetCode = print_danju(("合台通知"), username, zhangdanid, strimgd, _
               ("") _
                                         , printer, ("本地合台通知单"), ("本地合台通知单"))
            If strRetCode <> "OK" Then
                ht = strRetCode
                Exit Function
            End If
        End If

        ' The source table is freed only when no open order remains on it; another open order
        ' there keeps its state.
        strSql = params("select udrfnbr from brinotia_dingdan where udtwh=? and (udflag='进行中' or udflag='存单')", httaiid)
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            ht = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)
        If dr.GetLength(0) < 1 Then
            strSql = params("update brinotia_th set thtaiweiflag='空台' where thrfnbr=?", httaiid)
            strRetCode = excute(strSql)
            If strRetCode <> "OK" Then
                ht = strRetCode
                Exit Function
            End If
        End If
        ht = "OK"
        Exit Function
errhandler:
        ht = Err.Description

    End Function

    ''' <summary>
    ''' Moves order zhangdanid to table zttaiid by rewriting udtwh and udthtainum, marks zttaiid 正用,
    ''' queues 转台通知 notices, and finally marks the old table taiid 空台 when no open order remains on
    ''' it. Unlike ht, the anquyu printer is found from the destination zttaiid, while brinotia_fkf
    ''' and brinotia_ccb rows are still chosen through the group of the old taiid. A missing 转台通知
    ''' row simply queues nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function zt(ByVal zttaiid As String, ByVal zttainame As String, ByVal zhangdanid As String, ByVal username As String, ByVal taiid As String, ByVal printer As String, ByVal tainame As String) As String
        On Error GoTo errhandler
        Dim strimgd, jchuda, jcccbda, jcbddy As String
        Dim strSql As String
        Dim strRetCode As String
        Dim dr() As DataRow
        Dim strsc As String
        Dim i As Long
        strimgd = ""
        jchuda = ""
        jcccbda = ""
        jcbddy = ""
        ' zttainame goes into udthtainum, the column pintai, dpzt and fasong match table names
        ' against.
        strSql = params("update brinotia_dingdan set udtwh=?,udthtainum=? where udrfnbr=?", zttaiid, zttainame, zhangdanid)
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            zt = strRetCode
            Exit Function
        End If
        strSql = params("update brinotia_th set thtaiweiflag='正用' where  thrfnbr=?", zttaiid)
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            zt = strRetCode
            Exit Function
        End If
        ' The notice text names the old table first and the new one second.
        strimgd = tainame & "台位的客人已转台至" & zttainame & "台位"

        strSql = "select * from brinotia_dfcrelation where dfcdjname='转台通知'"
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            zt = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)

        If dr.GetLength(0) > 0 Then
            jchuda = dr(0).Item("dfcchuda")
            jcccbda = dr(0).Item("dfcccbda")
            jcbddy = dr(0).Item("dfcbddy")

        End If
        If printer = "anquyu" Then
            strSql = params("select syprnbr from brinotia_sy where syrfnbr=(select distinct thsynbr from brinotia_th where thrfnbr=?)", zttaiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                zt = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            printer = Trim(dr(0).Item(0))
        End If
        '出厨打部分
        If jchuda = "是" Then
            strSql = params("select fkrfnbr,fkname,fkprnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=?  and deutnbr is null)) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))", zhangdanid, taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                zt = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)
                strRetCode = print_danju("转台通知", username, zhangdanid, strimgd, _
                ("") _
                                             , dr(i).Item("fkprnbr"), dr(i).Item("fkrfnbr"), dr(i).Item("fkname"))
                If strRetCode <> "OK" Then
                    zt = strRetCode
                    Exit Function
                End If
            Next
        End If
        '出出厨打部分
        If jcccbda = "是" Then
            strSql = params("select ccbrfnbr,ccbname,ccbprnbr,ccbprname from brinotia_ccb where ccbrfnbr in (select ckccbnbr from brinotia_ckrelation where ckfknbr in (select fkrfnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr=? and deutnbr is null)) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))))", zhangdanid, taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                zt = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)
                strRetCode = print_danju("转台通知", username, zhangdanid, strimgd, _
                ("") _
                                             , dr(i).Item("ccbprnbr"), dr(i).Item("ccbrfnbr"), dr(i).Item("ccbname"))
                If strRetCode <> "OK" Then
                    zt = strRetCode
                    Exit Function
                End If
            Next
        End If
        '本地打印部分
        If jcbddy = "是" Then
            strRetCode = print_danju("转台通知", username, zhangdanid, strimgd, _
               ("") _
                                         , printer, ("本地转台通知单"), ("本地转台通知单"))
            If strRetCode <> "OK" Then
                zt = strRetCode
                Exit Function
            End If
        End If

        ' Checked after the move, so the moved order no longer counts for taiid.
        strSql = params("select udrfnbr from brinotia_dingdan where udtwh=? and (udflag='进行中' or udflag='存单')", taiid)
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            zt = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)
        If dr.GetLength(0) < 1 Then
            strSql = params("update brinotia_th set thtaiweiflag='空台' where  thrfnbr=?", taiid)
            strRetCode = excute(strSql)
            If strRetCode <> "OK" Then
                zt = strRetCode
                Exit Function
            End If
        End If
        zt = "OK"
        Exit Function
errhandler:
        zt = Err.Description
    End Function

    ''' <summary>
    ''' Moves the single detail line caipinid to the open order on table httaiid whose udthtainum is
    ''' httainame and queues 转台通知 notices about product spid. When such an order exists its udrfnbr
    ''' replaces the htzhangdanid argument; otherwise the argument is used as given. The function
    ''' declares no return type, so it returns Object, and every path stores a string in it.
    ''' </summary>
    <WebMethod()> _
    Public Function dpzt(ByVal spid As String, ByVal username As String, ByVal zhangdanid As String, ByVal taiid As String, ByVal printer As String, ByVal httaiid As String, ByVal httainame As String, ByVal htzhangdanid As String, ByVal caipinid As String, ByVal tainame As String, ByVal caipinname As String)
        On Error GoTo errhandler
        Dim strimgd, jchuda, jcccbda, jcbddy As String
        Dim strSql As String
        Dim strRetCode As String
        Dim dr() As DataRow
        Dim strsc As String
        Dim i As Long
        strimgd = ""
        jchuda = ""
        jcccbda = ""
        jcbddy = ""

        strSql = params("select udrfnbr from brinotia_dingdan where udtwh=? and udthtainum=? and (udflag='进行中' or udflag='存单')", httaiid, httainame)
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            dpzt = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)
        If dr.GetLength(0) > 0 Then
            htzhangdanid = Trim(dr(0).Item("udrfnbr"))
        End If
        ' Only the line moves; neither order's header nor any table state is changed.
        strSql = params("update brinotia_detail set deudnbr =?  where derfnbr=?", htzhangdanid, caipinid)
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            dpzt = strRetCode
            Exit Function
        End If
        strimgd = tainame & "台位的商品" & caipinname & "已经转台至" & httainame & "台位"



        strSql = "select * from brinotia_dfcrelation where dfcdjname='转台通知'"
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            dpzt = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)

        If dr.GetLength(0) > 0 Then
            jchuda = dr(0).Item("dfcchuda")
            jcccbda = dr(0).Item("dfcccbda")
            jcbddy = dr(0).Item("dfcbddy")

        End If
        If printer = "anquyu" Then
            ' The local printer follows the destination httaiid, while the brinotia_fkf and
            ' brinotia_ccb queries below use taiid and the product spid rather than the order's
            ' lines.
            strSql = params("select syprnbr from brinotia_sy where syrfnbr=(select distinct thsynbr from brinotia_th where thrfnbr=?)", httaiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                dpzt = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            printer = Trim(dr(0).Item(0))
        End If
        '出厨打部分
        If jchuda = "是" Then
            ' One notice per brinotia_fkf row linked to spid's spusnbr and to the group of taiid.
            strSql = params("select fkrfnbr,fkname,fkprnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr =?) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))", spid, taiid)

            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                dpzt = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)
                strRetCode = print_danju("转台通知", username, zhangdanid, strimgd, _
                ("") _
                                             , dr(i).Item("fkprnbr"), dr(i).Item("fkrfnbr"), dr(i).Item("fkname"))
                If strRetCode <> "OK" Then
                    dpzt = strRetCode
                    Exit Function
                End If
            Next
        End If
        '出出厨打部分
        If jcccbda = "是" Then
            strSql = params("select ccbrfnbr,ccbname,ccbprnbr,ccbprname from brinotia_ccb where ccbrfnbr in (select ckccbnbr from brinotia_ckrelation where ckfknbr in (select fkrfnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr =?) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr =?)))))", spid, taiid)
            strRetCode = excute(strSql)
            If strRetCode <> "OK" Then
                dpzt = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)
                strRetCode = print_danju("转台通知", username, zhangdanid, strimgd, _
                ("") _
                                             , dr(i).Item("ccbprnbr"), dr(i).Item("ccbrfnbr"), dr(i).Item("ccbname"))
                If strRetCode <> "OK" Then
                    dpzt = strRetCode
                    Exit Function
                End If
            Next
        End If
        '本地打印部分
        If jcbddy = "是" Then
            ' The local job carries 本地单品转台通知单 in both the group and the target column.
            strRetCode = print_danju("转台通知", username, zhangdanid, strimgd, _
               ("") _
                                         , printer, ("本地单品转台通知单"), ("本地单品转台通知单"))
            If strRetCode <> "OK" Then
                dpzt = strRetCode
                Exit Function
            End If
        End If

        dpzt = "OK"

        Exit Function
errhandler:
        dpzt = Err.Description
    End Function

    ''' <summary>
    ''' Queues one 预结单 job for order udrfnbr with empty content, on the caller's printer or, for
    ''' anquyu, on the printer of taiid's brinotia_sy row. The group and target columns get syrfnbr
    ''' and syname of that row; when taiid has none, dr(0) raises and the error text is returned. No
    ''' brinotia_dfcrelation row switches this job, and like dpzt the function returns Object.
    ''' </summary>
    <WebMethod()> _
    Public Function yujiedan(ByVal taiid As String, ByVal username As String, ByVal udrfnbr As String, ByVal printer As String)
        On Error GoTo errhandler
        Dim strStr As String
        Dim dr() As DataRow
        Dim strSql As String
        Dim strRetCode As String

        '从基础数据管理系统定义的打印设备库中查看指定的预结单打印设备，要求该设备要注册为用户打印设备
        If printer = "anquyu" Then
            strSql = params("select syprnbr from brinotia_sy where syrfnbr=(select distinct thsynbr from brinotia_th where thrfnbr=?)", taiid)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                yujiedan = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            printer = Trim(dr(0).Item(0))

        End If
        strSql = params("select syrfnbr,syname from brinotia_sy where syrfnbr=(select thsynbr from brinotia_th where thrfnbr=?)", taiid)
        strRetCode = excuterecordset(strSql)
        If strRetCode <> "OK" Then
            yujiedan = strRetCode
            Exit Function
        End If
        dr = getrecordset1(strSql)
        strRetCode = print_danju(("预结单"), username, udrfnbr, ("") _
                                         , ("") _
                                         , printer, dr(0).Item("syrfnbr"), dr(0).Item("syname"))
        If strRetCode <> "OK" Then
            yujiedan = strRetCode
            Exit Function
        End If

        yujiedan = "OK"
        Exit Function
errhandler:
        yujiedan = Err.Description

    End Function

    ''' <summary>
    ''' Queues one 菜单 job listing every line of order udrfnbr whose deutnbr is null, only when the
    ''' brinotia_dfcrelation row named 菜单 has dfcbddy 是. When the flag is off it returns a message
    ''' that the document is set not to print; when the order has no such line it returns "OK"
    ''' without queueing. The config read has no excuterecordset pre-check, so a failed query raises
    ''' in getrecordset1 and errhandler returns the error text.
    ''' </summary>
    <WebMethod()> _
    Public Function dayincaidan(ByVal udrfnbr As String, ByVal username As String, ByVal printer As String)
        On Error GoTo errhandler

        Dim strStr As String
        Dim strimgd As String
        strimgd = ""
        Dim jcchuda, jcccbda, jcbddy As String
        Dim dr(), dr1() As DataRow
        Dim strSql As String
        Dim strRetCode As String
        jcchuda = ""
        jcccbda = ""
        jcbddy = ""
        Dim i As Long

        strSql = "select * from brinotia_dfcrelation where dfcdjname='菜单'"
        dr = getrecordset1(strSql)
        If dr.GetLength(0) > 0 Then
            jcchuda = Trim(dr(0).Item("dfcchuda"))
            jcccbda = Trim(dr(0).Item("dfcccbda"))
            jcbddy = Trim(dr(0).Item("dfcbddy"))
        Else
            dayincaidan = "请先到基础数据管理系统定义菜单的打印类型!"
            Exit Function

        End If

        If dr.GetLength(0) > 0 Then
            jcchuda = Trim(dr(0).Item("dfcchuda"))
            jcccbda = Trim(dr(0).Item("dfcccbda"))
            jcbddy = Trim(dr(0).Item("dfcbddy"))
        End If
        If printer = "anquyu" Then
            ' With anquyu the table comes from the order itself: udtwh of udrfnbr leads to
            ' brinotia_th, then to brinotia_sy and its syprnbr.
            strSql = params("select syprnbr from brinotia_sy where syrfnbr=(select distinct thsynbr from brinotia_th where thrfnbr=(select distinct udtwh from brinotia_dingdan where udrfnbr=?))", udrfnbr)
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                dayincaidan = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            printer = Trim(dr(0).Item(0))

        End If

        If jcbddy = "是" Then
            ' Lines are listed in derfnbr-free order from the query, each quoted after filter as
            ' in cuicai.
            strSql = "select derfnbr from brinotia_detail where deudnbr='" & filter(udrfnbr) & "' and deutnbr is null"
            dr = getrecordset1(strSql)
            strimgd = ""
            For i = 0 To dr.GetUpperBound(0)
                strimgd = strimgd & "'" & filter(dr(i).Item(0)) & "',"
            Next

            If Len(strimgd) > 0 Then
                strimgd = Mid(strimgd, 1, Len(strimgd) - 1)
                strRetCode = print_danju(("菜单"), username, udrfnbr, strimgd _
                              , ("") _
                                                                       , printer, ("") _
                                                                       , ("") _
                                                                       )
                If strRetCode <> "OK" Then
                    dayincaidan = strRetCode
                    Exit Function
                End If
            Else
                dayincaidan = "OK"
                Exit Function
            End If
        Else
            dayincaidan = "打印设置中将此单据设置成为不打印状态！"
            Exit Function

        End If

        dayincaidan = "OK"
        Exit Function
errhandler:
        dayincaidan = Err.Description


    End Function

    ''' <summary>
    ''' Writes the lines in ds.Tables(0) for table tainame into its open order, queues 菜单 and 点菜单
    ''' jobs, then marks the order 存单 and its lines printed and saved. It stops first when
    ''' brinotia_pdasq has sqflag 否, when brinotia_pda has more rows than sqmaxnum, when the table
    ''' has no open order, or when udczflag is 是. Step order matters: lines go in as decdflag 未存 and
    ''' dechuda from the client, printing selects by 未存 and 未打印, and only the final updates turn
    ''' them into 已存 and 已打印.
    ''' </summary>
    <WebMethod()> _
    Public Function fasong(ByVal tainame As String, ByRef ds As DataSet, ByVal prrfnbr As String, ByVal username As String) As String
        '01 变量定义
        On Error GoTo errhandler

        Dim dr(), dr1() As DataRow
        Dim strSql As String
        Dim strRetCode As String
        Dim strDYDDY, jchuda, jcccbda, jcbddy As String
        Dim strDYSTR As String
        Dim strtest As String
        Dim strDYCCB As String
        Dim zhangdanid, sytaiid, d_Flag As String
        Dim Fun_rtn As String

        Dim i As Long
        Dim j As Long
        Dim hcnum As Long
        Dim dayprintflag As String

        '对PDA的权限做判断
        Dim maxnum As Integer
        strSql = "select * from brinotia_pdasq"
        dr = getrecordset1(strSql)
        ' Only the first brinotia_pdasq row is read; an empty table makes dr(0) raise into
        ' errhandler.
        maxnum = dr(0)("sqmaxnum")
        If dr(0)("sqflag") = "否" Then
            Fun_rtn = "您没有被授权使用PDA无线点菜系统，请联系相应的经销商！"
            fasong = Fun_rtn
            Exit Function
        End If

        strSql = "select * from brinotia_pda"
        dr = getrecordset1(strSql)
        ' Example: sqmaxnum 5 allows five rows in brinotia_pda; a sixth stops every send.
        If dr.GetLength(0) > maxnum Then
            Fun_rtn = "您注册的PDA数量大于被授权的数量，请联系相应的经销商！"
            fasong = Fun_rtn
            Exit Function
        End If


        Dim strSendTime As String

        Dim dz_sum As Double
        Dim dz_Money As Double
        Dim dz_Finish As Boolean

        Dim drBasic_CUR() As DataRow
        Dim drClient_CUR() As DataRow
        Dim drDingdanclient_CUR() As DataRow
        Dim drTran_CUR() As DataRow
        Dim dyckm_CUR() As DataRow

        ' Each row is one line to send and must carry despnbr, despname, dedcjnum, dezsnbr and the
        ' value columns copied below; a missing column makes Item raise into errhandler.
        dr = ds.Tables(0).Select()

        ' The database clock is read once, so every line of this send gets the same dedytime, and
        ' the same value picks the day for gethcnum.
        strSendTime = getsysdate()

        strSql = params("select udrfnbr,udtwh,udczflag from brinotia_dingdan where udthtainum= ? and (udflag='进行中' or udflag='存单')", tainame)
        dr1 = getrecordset1(strSql)
        If dr1.GetLength(0) <= 0 Then
            Fun_rtn = "该台不存在或没有开台！"
            fasong = Fun_rtn
            Exit Function
        End If
        ' Only the first open order found for tainame is used.
        zhangdanid = dr1(0)("udrfnbr")
        sytaiid = dr1(0)("udtwh")
        d_Flag = dr1(0)("udczflag")
        If d_Flag = "是" Then
            Fun_rtn = "该帐单正在被他人操作，请稍候！"
            fasong = Fun_rtn
            Exit Function
        End If


        '02 将一个新菜单的信息写入数据库
        '2.1 点菜信息

        '检查菜单里的菜品是否存在
        For i = 0 To dr.GetUpperBound(0)
            ' Validation pass over all rows: a product must exist with spkjflag 可见, and the
            ' message names the first missing one before anything is written.
            strSql = "select sprfnbr,spname_cn  from brinotia_sp where spkjflag='可见' and sprfnbr='" & filter(dr(i).Item("despnbr")) & "'"
            dr1 = getrecordset1(strSql)
            If dr1.GetLength(0) <= 0 Then
                Fun_rtn = "菜品 " & dr(i).Item("despname") & " 不存在，请重新下载菜品！"
                fasong = Fun_rtn
                Exit Function
            End If
        Next

        For i = 0 To dr.GetUpperBound(0)
            ' dedcjnum identifies a line across resends: a line whose dedcjnum already exists on
            ' this order is skipped, so sending the same rows twice inserts each one once.
            strSql = params("select derfnbr from brinotia_detail where deudnbr=? and dedcjnum=?", zhangdanid, dr(i).Item("dedcjnum"))
            dr1 = getrecordset1(strSql)
            If dr1.GetLength(0) < 1 Then

                Dim strrfnbr As String
                Dim strdeczyname As String
                Dim strdesptbid,desppx  As String
                ' Key and hcnum are drawn right before this line's insert, so each sees the line
                ' inserted before it, e.g. keys UD0001004 then UD0001005; hcnum rises line by line
                ' only when the order's udday falls on the send day, since gethcnum counts only
                ' such orders.
                strrfnbr = getMaxRfnum("brinotia_detail", "derfnbr", zhangdanid, 3)
                hcnum = gethcnum(strSendTime)


                
                ' The two inserts differ only in dezsnbr, which is written when the incoming value
                ' is not DBNull and left out of the insert otherwise.
                If IsDBNull(dr(i).Item("dezsnbr")) Then
                    strSql = params("insert into brinotia_detail(derfnbr,deudnbr,despnbr,despname,dezuofa,dejiajia,demany,deprice,dejine,deunit,dezhjine,dezkl,deczyname,demany2,deunit2,deqcflag,decdflag,dechuda,dehcnum,dedcjnum)values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'未存',?,?,?)", strrfnbr, _
                    zhangdanid, dr(i).Item("despnbr"), _
                    dr(i).Item("despname"), _
                    dr(i).Item("dezuofa"), _
                    dr(i).Item("dejiajia"), _
                    dr(i).Item("demany"), _
                    dr(i).Item("deprice"), _
                    dr(i).Item("dejine"), dr(i).Item("deunit"), _
                    dr(i).Item("dezhjine"), _
                    dr(i).Item("dezkl"), dr(i).Item("deczyname"), _
                    dr(i).Item("demany2"), dr(i).Item("deunit2"), dr(i).Item("deqcflag"), _
                    dr(i).Item("dechuda"), hcnum, dr(i).Item("dedcjnum"))
                Else
                    strdesptbid = dr(i).Item("dezsnbr")

                    strSql = params("insert into brinotia_detail(derfnbr,deudnbr,despnbr,despname,dezuofa,dejiajia,demany,deprice,dejine,deunit,dezhjine,dezkl,deczyname,demany2,deunit2,deqcflag,decdflag,dechuda,dehcnum,dezsnbr,dedcjnum)values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'未存',?,?,?,?)", strrfnbr, _
                    zhangdanid, dr(i).Item("despnbr"), _
                    dr(i).Item("despname"), _
                    dr(i).Item("dezuofa"), _
                    dr(i).Item("dejiajia"), _
                    dr(i).Item("demany"), _
                    dr(i).Item("deprice"), _
                    dr(i).Item("dejine"), dr(i).Item("deunit"), _
                    dr(i).Item("dezhjine"), _
                    dr(i).Item("dezkl"), dr(i).Item("deczyname"), _
                    dr(i).Item("demany2"), dr(i).Item("deunit2"), dr(i).Item("deqcflag"), _
                    dr(i).Item("dechuda"), hcnum, strdesptbid, dr(i).Item("dedcjnum"))
                End If

                
                strRetCode = excute(strSql)
                If strRetCode <> "OK" Then
                    fasong = strRetCode
                    Exit Function
                End If

                '变单品打印
                strSql = "select uccxnbr from brinotia_cxspgl where ucusnbr =(select spusnbr from brinotia_sp where sprfnbr='" & filter(dr(i).Item("despnbr")) & "')"
                strRetCode = excute(strSql)

                ' For each brinotia_cxspgl row matching the product's spusnbr, a
                ' brinotia_screlation row links the new line strrfnbr to its uccxnbr.
                dr1 = getrecordset1(strSql)
                For j = 0 To dr1.GetUpperBound(0)
                    Dim drsy() As DataRow
                    Dim spsyid As String
                    Dim drchuda() As DataRow

                    spsyid = dr1(j).Item("uccxnbr")
                    strSql = "insert into brinotia_screlation(scdenbr,sccxnbr)values('" & strrfnbr & "','" & spsyid & "')"
                    strRetCode = excute(strSql)
                Next j
            End If
        Next i

        '02.2 将senttime写入数据库和更新帐单上的金额
        strSql = "update brinotia_detail set dedytime='" & strSendTime & "' where deudnbr='" & zhangdanid & "' and decdflag='未存' and deutnbr is null "
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            fasong = strRetCode
            Exit Function
        End If

        '整张点菜单时，指定的打印机为按区域
        If prrfnbr = "anquyu" Then
            ' Same anquyu lookup as elsewhere, starting from sytaiid, the table of the found
            ' order.
            strSql = "select syprnbr from brinotia_sy where syrfnbr=(select distinct thsynbr from brinotia_th where thrfnbr='" & sytaiid & "')"
            strRetCode = excuterecordset(strSql)
            If strRetCode <> "OK" Then
                fasong = strRetCode
                Exit Function
            End If
            dr = getrecordset1(strSql)
            prrfnbr = Trim(dr(0).Item(0))

        End If

        '03 点菜单打印部分
        '3.1 点菜单

        strDYDDY = "否"
        ' From the 菜单 row only dfcbddy is read, switching the single local job.
        strSql = "select * from brinotia_dfcrelation where dfcdjname='菜单'"
        drTran_CUR = getrecordset1(strSql)
        If drTran_CUR.GetLength(0) > 0 Then
            strDYDDY = Trim(drTran_CUR(0).Item("dfcbddy"))
        End If
        If strDYDDY = "是" Then
            ' The 菜单 job lists all 未存 lines, while the 点菜单 jobs below list the 未打印 ones.
            strSql = "select derfnbr from brinotia_detail where deudnbr='" & filter(zhangdanid) & "' and deutnbr is null and decdflag='未存'"
            drTran_CUR = getrecordset1(strSql)
            strDYSTR = ""
            For i = 0 To drTran_CUR.GetUpperBound(0)
                strDYSTR = strDYSTR & "'" & filter(drTran_CUR(i).Item(0)) & "',"
            Next
            If Len(strDYSTR) > 0 Then
                strDYSTR = Mid(strDYSTR, 1, Len(strDYSTR) - 1)
                strtest = print_danju(("菜单"), username, zhangdanid, strDYSTR _
                               , ("") _
                                     , prrfnbr, ("") _
                                     , ("") _
                        )
                If strtest <> "OK" Then
                    fasong = strtest
                    Exit Function
                End If
            End If
        End If

        ' Reset so that a missing 点菜单 row leaves all three branches off.
        jchuda = ""
        jcccbda = ""
        jcbddy = ""
        strDYSTR = ""
        dayprintflag = ""

        strSql = "select * from brinotia_dfcrelation where dfcdjname='点菜单'"
        drTran_CUR = getrecordset1(strSql)
        If drTran_CUR.GetLength(0) > 0 Then
            jchuda = Trim(drTran_CUR(0).Item("dfcchuda"))
            jcccbda = Trim(drTran_CUR(0).Item("dfcccbda"))
            jcbddy = Trim(drTran_CUR(0).Item("dfcbddy"))
        End If

        If jcbddy = "是" Then

            ' The local 点菜单 job lists the unprinted lines with deutnbr null on the resolved
            ' printer.
            strSql = "select derfnbr from brinotia_detail where deudnbr='" & filter(zhangdanid) & "' and deutnbr is null and dechuda='未打印'"
            drTran_CUR = getrecordset1(strSql)
            strDYSTR = ""
            For i = 0 To drTran_CUR.GetUpperBound(0)
                strDYSTR = strDYSTR & "'" & filter(drTran_CUR(i).Item(0)) & "',"
            Next
            If Len(strDYSTR) > 0 Then

                strDYSTR = Mid(strDYSTR, 1, Len(strDYSTR) - 1)
                strtest = print_danju(("点菜单"), username, zhangdanid, strDYSTR _
                               , ("") _
                                     , (prrfnbr), ("") _
                                     , ("") _
                        )

                If strtest <> "OK" Then
                    fasong = strtest
                    Exit Function
                End If

            End If
        End If

        '3.2 出品部门

        If jchuda = "是" Then

            ' brinotia_fkf rows are chosen from the unprinted lines and the group of sytaiid as in
            ' cuicai, with the keys written into the SQL text instead of bound.
            strSql = "select fkrfnbr,fkname,fkprnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr='" & zhangdanid & "' and dechuda='未打印' and deutnbr is null)) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr ='" & sytaiid & "')))"
            dr = getrecordset1(strSql)
            For i = 0 To dr.GetUpperBound(0)

                strSql = "select derfnbr from brinotia_detail where deudnbr='" & zhangdanid & "' and dechuda='未打印' and deutnbr is null and despnbr in (select sprfnbr from brinotia_sp where spusnbr in (select sfusnbr from brinotia_sfrelation where sffknbr='" & filter(dr(i).Item("fkrfnbr")) & "'))"
                dr1 = getrecordset1(strSql)
                strDYSTR = ""
                For j = 0 To dr1.GetUpperBound(0)
                    strDYSTR = strDYSTR & "'" & filter(dr1(j).Item(0)) & "',"
                Next
                If Len(strDYSTR) > 0 Then
                    strDYSTR = Mid(strDYSTR, 1, Len(strDYSTR) - 1)
                    strtest = print_danju("点菜单", username, zhangdanid, strDYSTR, _
                                          "", dr(i).Item("fkprnbr"), dr(i).Item("fkrfnbr"), dr(i).Item("fkname"))
                    If strtest <> "OK" Then
                        fasong = strtest
                        Exit Function
                    End If
                End If
            Next
        End If

        '3.3 出出部门
        If jcccbda = "是" Then
            ' brinotia_ccb rows are reached from those brinotia_fkf rows through
            ' brinotia_ckrelation, one job each.
            strSql = "select ccbrfnbr,ccbname,ccbprnbr,ccbprname from brinotia_ccb where ccbrfnbr in (select ckccbnbr from brinotia_ckrelation where ckfknbr in (select fkrfnbr from brinotia_fkf where fkrfnbr in(select sffknbr from brinotia_sfrelation where sfusnbr in (select distinct spusnbr from brinotia_sp where sprfnbr in (select despnbr from brinotia_detail where deudnbr='" & zhangdanid & "' and dechuda='未打印' and deutnbr is null)) and fkrfnbr in(select syffknbr from brinotia_syfrelation where syfsynbr in (select thsynbr from brinotia_th where thrfnbr ='" & sytaiid & "')))))"
            dr = getrecordset1(strSql)
            strDYSTR = ""
            For i = 0 To dr.GetUpperBound(0)

                strSql = "select derfnbr from brinotia_detail where deudnbr='" & zhangdanid & "' and dechuda='未打印' and deutnbr is null and despnbr in (select sprfnbr from brinotia_sp where spusnbr in (select sfusnbr from brinotia_sfrelation where sffknbr in(select ckfknbr from brinotia_ckrelation where ckccbnbr='" & filter(dr(i).Item("ccbrfnbr")) & "')))"
                dr1 = getrecordset1(strSql)
                strDYSTR = ""
                For j = 0 To dr1.GetUpperBound(0)
                    strDYSTR = strDYSTR & "'" & filter(dr1(j).Item(0)) & "',"
                Next
                If Len(strDYSTR) > 0 Then
                    strDYSTR = Mid(strDYSTR, 1, Len(strDYSTR) - 1)
                    strtest = print_danju("点菜单", username, zhangdanid, strDYSTR, _
                                          "", dr(i).Item("ccbprnbr"), dr(i).Item("ccbrfnbr"), dr(i).Item("ccbname"))
                    If strtest <> "OK" Then
                        fasong = strtest
                        Exit Function
                    End If
                End If
            Next
        End If

        '3.4 更新划菜和总单状态


        strSql = "update brinotia_detail set dechuda='已打印' where deudnbr='" & zhangdanid & "' and dechuda='未打印' and deutnbr is null "
        ' These updates come after all jobs; marking 已打印 earlier would leave the selects above
        ' empty. A failure here leaves the jobs queued and the lines 未打印.
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            fasong = strRetCode
            Exit Function
        End If

        ' 存单 is one of the two open flags, so the order stays visible to pintai and to later
        ' sends.
        strSql = "update brinotia_dingdan set udflag='存单' where udrfnbr='" & zhangdanid & "'"
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            fasong = strRetCode
            Exit Function
        End If

        ' Sets decdflag 已存 on every line of the order, not only the ones sent now.
        strSql = "update brinotia_detail set decdflag='已存' where deudnbr='" & filter(zhangdanid) & "'"
        strRetCode = excute(strSql)
        If strRetCode <> "OK" Then
            fasong = strRetCode
            Exit Function
        End If


        fasong = "OK"
        Exit Function

errhandler:
        fasong = Err.Description


    End Function




End Class
