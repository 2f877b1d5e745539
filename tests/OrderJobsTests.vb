''' <summary>
''' Exercises the service's order jobs over SOAP. Each test seeds rows under its own id prefix with
''' Open or Clear, calls one job with Said or Ask, and checks the answer or the rows read back with
''' Rows.
''' </summary>
Public Class OrderJobsTests
    <Fact>
    Public Sub IshaverightFollowsTheRightAndRoleTrees()
        Clear("IR")
        ' rights IRR1 > IRR2 > IRR3 and IRR5; roles IRL1 > IRL2; user IRU1 holds IRR2 and IRL1; IRL2 holds IRR5
        Run("insert into brinotia_right(rtrfnbr,rtpnbr) values ('IRR1',null),('IRR2','IRR1'),('IRR3','IRR2'),('IRR5',null)",
            "insert into brinotia_role(rlrfnbr,rlpnbr) values ('IRL1',null),('IRL2','IRL1')",
            "insert into brinotia_udrrrelation(usnbr,rtnbr,rlnbr) values ('IRU1','IRR2',null),('IRU1',null,'IRL1'),(null,'IRR5','IRL2')")
        ' IRR2 is held directly and IRR3 lies below it in the right tree. IRR5 comes through IRL2,
        ' the child of held role IRL1, so held rights and roles also grant the rights below them.
        For Each held In {"IRR2", "IRR3", "IRR5"}
            Assert.Equal("true", Said("ishaveright", "userid", "IRU1", "rightid", held))
        Next
        ' The doubled quote stores the user id IRO'Neil, which puts a quote inside a job argument.
        Run("insert into brinotia_udrrrelation(usnbr,rtnbr,rlnbr) values ('IRO''Neil','IRR2',null)")
        Assert.Equal("true", Said("ishaveright", "userid", "IRO'Neil", "rightid", "IRR3"))
        ' IRR1 is the parent of the held IRR2, and a parent of a held right is not granted.
        Assert.Equal("false", Said("ishaveright", "userid", "IRU1", "rightid", "IRR1"))
    End Sub

    <Fact>
    Public Sub DaincaiAddsADishAndASetMenuWithItsParts()
        Open("DC")
        ' DCS3 is a set menu made of two DCS1 and one DCS2.
        Run("insert into brinotia_sp(sprfnbr,spname_cn,spunit,spprice) values ('DCS3','双人套餐','套',30)",
            "insert into brinotia_tcmx(tcrfnbr,tcspnbr,tcmxnbr,tcmany) values ('DCT1','DCS3','DCS1',2),('DCT2','DCS3','DCS2',1)")
        Assert.Equal("OK", Said("daincai", "zhangdanid", "DCU3", "spid", "DCS1", "spname", "宫保鸡丁", "spmany", "2", "spunit", "份", "userid", "U1", "username", "张三"))
        Assert.Equal("OK", Said("daincai", "zhangdanid", "DCU3", "spid", "DCS3", "spname", "Chef's 套餐", "spmany", "1", "spunit", "套", "userid", "U1", "username", "O'Brien"))
        Dim dishes = Rows("select derfnbr,despnbr,despname,demany,deprice,dejine,deunit,deczyid,deczyname from brinotia_detail where deudnbr='DCU3' order by derfnbr").
            Select(Function(r) String.Join("|", r.Elements().Select(Function(e) If(Decimal.TryParse(e.Value, Nothing), CDec(e.Value).ToString("0.##"), e.Value))))
        ' Ids are the order id plus a three-digit count. The price comes from the dish table, and
        ' the amount is quantity times price, 2 × 12.5 = 25. The set adds its own row and then one
        ' row per part with the part's count, name and unit, and only the part rows carry the
        ' operator.
        Assert.Equal({"DCU3001|DCS1|宫保鸡丁|2|12.5|25|份||", "DCU3002|DCS3|Chef's 套餐|1|30|30|套||",
                      "DCU3003|DCS1|宫保鸡丁|2|12.5|25|份|U1|O'Brien", "DCU3004|DCS2|米饭|1|8|8|碗|U1|O'Brien"}, dishes)
    End Sub

    <Fact>
    Public Sub GetdingdanGivesTheHeaderAndTheDishesNotCancelled()
        Open("GD")
        ' Setting deutnbr marks GDUD002 as cancelled, so Table2 leaves it out.
        Run("update brinotia_detail set deutnbr='TC1' where derfnbr='GDUD002'")
        Dim result = Ask("getdingdan", "zhangdanid", "GDUD")
        Assert.Equal("GDUD", Field(result.Descendants("Table1").Single(), "udrfnbr"))
        Assert.Equal({"GDUD001"}, result.Descendants("Table2").Select(Function(r) Field(r, "derfnbr")))
    End Sub

    <Fact>
    Public Sub BaocunzhangdanSavesTheOrderOrAnswersTheError()
        Open("BC")
        Assert.Equal("OK", Said("baocunzhangdan", "taiid", "BCTH", "zhangdanid", "BCUD", "udwaiter", "李四", "udnumber", "4", "uddesc", "靠窗", "prrfnbr", "", "username", "u"))
        Dim order = Rows("select udwaiter,udnumber,uddesc,udflag from brinotia_dingdan where udrfnbr='BCUD'").Single()
        Assert.Equal({"李四", "4", "靠窗", "存单"}, order.Elements().Select(Function(e) e.Value))
        ' An empty udnumber fails the integer column, and the driver's message comes back instead
        ' of OK.
        Assert.Contains("Incorrect integer value: '' for column `brinotia`.`brinotia_dingdan`.`udnumber`", Said("baocunzhangdan", "taiid", "BCTH", "zhangdanid", "BCUD", "udwaiter", "李四", "udnumber", "", "uddesc", "", "prrfnbr", "", "username", "u"))
    End Sub

    <Fact>
    Public Sub PintaiMarksTheSeatsWithAnOpenOrder()
        Open("PT")
        ' On table PTTH, PTA5 holds a stored order and PTA7 a settled one, while PTA8's open order
        ' is on table PTT2.
        Run("insert into brinotia_dingdan(udrfnbr,udtwh,udthtainum,udflag) values ('PTU5','PTTH','PTA5','存单'),('PTU7','PTTH','PTA7','已结'),('PTU8','PTT2','PTA8','进行中')")
        ' Only seat 1 (order PTUD from Open) and seat 5 are red, because the settled order and the
        ' other table's order leave their seats black.
        Dim expected = String.Join("*", Enumerable.Range(1, 15).Select(Function(i) If(i = 1 Or i = 5, "myRed", "myBlack")))
        Assert.Equal(expected, Said("pintai", "taiid", "PTTH", "udthtainum", "PTA"))
    End Sub

    <Fact>
    Public Sub FasongRefusesWithoutALicence()
        ' Nothing is set up, and the job answers with the fixed refusal text instead of OK.
        Assert.Equal("您没有被授权使用PDA无线点菜系统，请联系相应的经销商！", Said("fasong", "tainame", "FSA1", "prrfnbr", "anquyu", "username", "u"))
    End Sub
End Class
