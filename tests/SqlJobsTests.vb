''' <summary>
''' Checks the service's raw SQL jobs, excute, excuterecordset and getrecordset: the text they
''' store, how they answer bad statements, and the rows and schema they return.
''' </summary>
Public Class SqlJobsTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so SQ rows are cleared before every test and the
    ''' fixed ids do not collide with leftovers.
    ''' </summary>
    Public Sub New()
        Clear("SQ")
    End Sub

    <Fact>
    Public Sub ExcuteStoresChineseTextAndAnswersTheDriversError()
        Assert.Equal("OK", Said("excute", "strSQL", "insert into brinotia_sy(syrfnbr,syname,syprnbr) values ('SQSY','大厅','SQPR')"))
        Dim row = Rows("select syname, hex(syname) as bytes from brinotia_sy where syrfnbr='SQSY'").Single()
        Assert.Equal("大厅", Field(row, "syname"))
        ' hex gives the stored bytes, so this checks the encoding the text was written in, not
        ' only that it reads back the same.
        Assert.Equal("B4F3CCFC", Field(row, "bytes"))
        ' A failing statement answers with the driver's error text instead of OK.
        Assert.Contains("Table 'brinotia.brinotia_nosuch' doesn't exist", Said("excute", "strSQL", "insert into brinotia_nosuch values (1)"))
    End Sub

    <Fact>
    Public Sub ExcuterecordsetAnswersOkOrTheError()
        Assert.Equal("OK", Said("excuterecordset", "strsql", "select syrfnbr from brinotia_sy"))
        Assert.Contains("Unknown column 'sycolour'", Said("excuterecordset", "strsql", "select sycolour from brinotia_sy"))
    End Sub

    <Fact>
    Public Sub GetrecordsetGivesTheRowsAndColumnTypes()
        Run("insert into brinotia_sp(sprfnbr,spname_cn,spunit,spprice) values ('SQS1','宫保鸡丁','份',12.5)")
        Dim result = Ask("getrecordset", "strsql", "select sprfnbr,spname_cn,spunit,spprice from brinotia_sp where sprfnbr='SQS1'")
        Dim row = result.Descendants("Table1").Single()
        Assert.Equal({"SQS1", "宫保鸡丁", "份", "12.50"}, row.Elements().Select(Function(e) e.Value))
        Dim xs As XNamespace = "http://www.w3.org/2001/XMLSchema"
        Assert.Equal("xs:decimal", result.Descendants(xs + "element").Single(Function(e) e.@name = "spprice").@type)
    End Sub
End Class
