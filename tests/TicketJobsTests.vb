''' <summary>
''' Tests the jobs that put printed notes into the print queue. Each test builds a restaurant with
''' Open, sets the note type's rule with Rule, calls the job, and compares the rows from Tickets,
''' often also checking the dishes' print flags. The rule's three flags choose the local printer,
''' the kitchens and the counters. Printer anquyu sends the local row to the area's printer, while a
''' named printer such as QXP9 is used as given.
''' </summary>
Public Class TicketJobsTests
    <Theory>
    <InlineData("cuicai", "催菜单", "未打印")>
    <InlineData("jiaoqi", "叫起单", "未打印")>
    <InlineData("chongsongchu", "重送厨", "已打印")>
    Public Sub ListedDishesGoToTheLocalPrinterTheKitchenAndItsCounter(job As String, type As String, printed As String)
        ' cuicai, jiaoqi and chongsongchu give the prefixes CU, JI and CH, so each case has its
        ' own rows.
        Dim p = job.Substring(0, 2).ToUpper()
        Open(p)
        Rule(type, "是", "是", "是")
        ' pXX001 belongs to another order, although it is listed in dddesc1.
        Run($"insert into brinotia_detail(derfnbr,deudnbr,despnbr,despname,dechuda) values ('{p}XX001','{p}XX','{p}S1','宫保鸡丁','未打印')")
        Assert.Equal("OK", Said(job, "dddesc1", $"'{p}UD001','{p}UD002','{p}XX001'", "taiid", $"{p}TH", "zhangdanid", $"{p}UD", "printer", "anquyu", "username", "O'Brien"))
        ' The local row gets both listed pUD dishes but not pXX001. Only pUD001 reaches kitchen
        ' pFK, because pS1 is of group pUS, which pFK serves, while no kitchen serves pS2's group
        ' pUX. Counter pCB gets the same dishes as its kitchen.
        Assert.Equal({$"{type}|O'Brien|{p}PR|||'{p}UD001','{p}UD002'",
                      $"{type}|O'Brien|{p}FP|{p}FK|{p}热菜厨房|'{p}UD001'",
                      $"{type}|O'Brien|{p}CP|{p}CB|{p}出菜口|'{p}UD001'"}, Tickets($"{p}UD"))
        Dim numbers = Rows($"select ddrfnbr from brinotia_dayinduilie where ddzhangdanid='{p}UD' order by ddrfnbr").Select(Function(r) Field(r, "ddrfnbr")).ToList()
        Assert.All(numbers, Sub(n) Assert.Matches("^dd\d{8}$", n))
        ' Queue ids are dd plus eight digits and are given in sequence, so the third is the first
        ' plus 2.
        Assert.Equal(CLng(numbers(0).Substring(2)) + 2, CLng(numbers(2).Substring(2)))
        ' Rows sort as pUD001, pUD002, pXX001: both listed order dishes take the case's printed
        ' value, while pXX001 keeps 未打印.
        Assert.Equal({printed, printed, "未打印"}, Rows($"select dechuda from brinotia_detail where derfnbr like '{p}%' order by derfnbr").Select(Function(r) Field(r, "dechuda")))
    End Sub

    <Fact>
    Public Sub QuxiaoPrintsTheCancelledDishesNotYetPrinted()
        Open("QX")
        Rule("取消菜单", "是", "是", "否")
        ' QXUD003 is cancelled and already printed, QXUD001 is cancelled and unprinted, and
        ' QXUD002 is not cancelled, so only QXUD001 should print.
        Run("insert into brinotia_detail(derfnbr,deudnbr,despnbr,despname,dechuda,deutnbr) values ('QXUD003','QXUD','QXS1','宫保鸡丁','已打印','TC1')",
            "update brinotia_detail set deutnbr='TC2' where derfnbr='QXUD001'")
        Assert.Equal("OK", Said("quxiao", "taiid", "QXTH", "zhangdanid", "QXUD", "printer", "QXP9", "username", "O'Brien"))
        ' Counters are off in the rule, so only the local printer QXP9 and the kitchen get a row.
        Assert.Equal({"取消菜单|O'Brien|QXP9|||'QXUD001'", "取消菜单|O'Brien|QXFP|QXFK|QX热菜厨房|'QXUD001'"}, Tickets("QXUD"))
        Assert.Equal({"已打印", "未打印", "已打印"}, Rows("select dechuda from brinotia_detail where deudnbr='QXUD' order by derfnbr").Select(Function(r) Field(r, "dechuda")))
    End Sub

    <Theory>
    <InlineData("cuicai", "催菜单")>
    <InlineData("jiaoqi", "叫起单")>
    <InlineData("chongsongchu", "重送厨")>
    <InlineData("quxiao", "取消菜单")>
    <InlineData("dayincaidan", "菜单")>
    Public Sub ATicketTypeWithoutARuleAsksForIt(job As String, type As String)
        ' The rule row is removed so the job stops at the missing rule, and the other arguments
        ' are dummies.
        Run($"delete from brinotia_dfcrelation where dfcdjname='{type}'")
        Dim answer = Said(job, "dddesc1", "'x'", "taiid", "x", "zhangdanid", "x", "udrfnbr", "x", "printer", "x", "username", "x")
        Assert.StartsWith($"请先到基础数据管理系统定义{type}的打印类型", answer)
    End Sub

    <Fact>
    Public Sub HtMergesTheOrderAndFreesTheMergedTable()
        Open("HT")
        Rule("合台通知", "是", "是", "是")
        ' HTT2 is made busy with order HTU2 on seat HTB1, which holds an already printed dish that
        ' the merge must carry over.
        Run("update brinotia_th set thtaiweiflag='正用' where thrfnbr='HTT2'",
            "insert into brinotia_dingdan(udrfnbr,udtwh,udthtainum,udflag) values ('HTU2','HTT2','HTB1','进行中')",
            "insert into brinotia_detail(derfnbr,deudnbr,despnbr,despname,dechuda) values ('HTU2001','HTU2','HTS1','宫保鸡丁','已打印')")
        Assert.Equal("OK", Said("ht", "zhangdanid", "HTUD", "username", "O'Brien", "printer", "anquyu", "taiid", "HTTH", "httainame", "HTB1",
                                "tainame", "HTA1", "htzhangdanid", "HTU2", "httaiid", "HTT2"))
        Assert.Equal({"HTU2001", "HTUD001", "HTUD002"}, Rows("select derfnbr from brinotia_detail where deudnbr='HTUD' order by derfnbr").Select(Function(r) Field(r, "derfnbr")))
        ' The merged order is flagged 合台 and its description points to HTUD.
        Assert.Equal({"合台", "合台单号：HTUD"}, Rows("select udflag,uddesc from brinotia_dingdan where udrfnbr='HTU2'").Single().Elements().Select(Function(e) e.Value))
        ' Notices are queued in the order kitchen, counter, local, each with the same text.
        Assert.Equal(Notices("HT", "合台通知", "本地合台通知单", "HTB1台位的客人已合台至HTA1台位"), Tickets("HTUD"))
        Assert.Equal("空台", Field(Rows("select thtaiweiflag from brinotia_th where thrfnbr='HTT2'").Single(), "thtaiweiflag"))
    End Sub

    ' The kitchen's, the counter's and the local printer's notice of restaurant p, as Tickets gives them.
    Private Function Notices(p As String, type As String, local As String, notice As String) As String()
        ' The local row holds the local label as both group and destination, where dish rows leave
        ' these fields empty.
        Return {$"{type}|O'Brien|{p}FP|{p}FK|{p}热菜厨房|{notice}", $"{type}|O'Brien|{p}CP|{p}CB|{p}出菜口|{notice}", $"{type}|O'Brien|{p}PR|{local}|{local}|{notice}"}
    End Function

    <Fact>
    Public Sub ZtMovesTheOrderToAnotherTable()
        Open("ZT")
        Rule("转台通知", "是", "是", "是")
        Assert.Equal("OK", Said("zt", "zttaiid", "ZTT2", "zttainame", "ZTB1", "zhangdanid", "ZTUD", "username", "O'Brien", "taiid", "ZTTH", "printer", "anquyu", "tainame", "ZTA1"))
        Assert.Equal({"ZTT2", "ZTB1"}, Rows("select udtwh,udthtainum from brinotia_dingdan where udrfnbr='ZTUD'").Single().Elements().Select(Function(e) e.Value))
        ' Descending ids put ZTTH before ZTT2, since H sorts after 2, so the old table is freed
        ' and the new one is in use.
        Assert.Equal({"空台", "正用"}, Rows("select thtaiweiflag from brinotia_th where thrfnbr like 'ZT%' order by thrfnbr desc").Select(Function(r) Field(r, "thtaiweiflag")))
        Assert.Equal(Notices("ZT", "转台通知", "本地转台通知单", "ZTA1台位的客人已转台至ZTB1台位"), Tickets("ZTUD"))
    End Sub

    <Fact>
    Public Sub DpztMovesOneDishToTheOrderOnAnotherTable()
        Open("DP")
        Rule("转台通知", "是", "是", "是")
        Run("insert into brinotia_dingdan(udrfnbr,udtwh,udthtainum,udflag) values ('DPU2','DPT2','DPB1','进行中')")
        Assert.Equal("OK", Said("dpzt", "spid", "DPS1", "username", "O'Brien", "zhangdanid", "DPUD", "taiid", "DPTH", "printer", "anquyu", "httaiid", "DPT2",
                                "httainame", "DPB1", "htzhangdanid", "", "caipinid", "DPUD001", "tainame", "DPA1", "caipinname", "宫保鸡丁"))
        ' Although htzhangdanid is empty, DPUD001 lands in DPU2, the open order on DPT2 seat DPB1,
        ' while DPUD002 stays.
        Assert.Equal({"DPU2", "DPUD"}, Rows("select deudnbr from brinotia_detail where derfnbr like 'DP%' order by derfnbr").Select(Function(r) Field(r, "deudnbr")))
        Assert.Equal(Notices("DP", "转台通知", "本地单品转台通知单", "DPA1台位的商品宫保鸡丁已经转台至DPB1台位"), Tickets("DPUD"))
    End Sub

    <Fact>
    Public Sub YujiedanPrintsAPreBillToTheAreasPrinter()
        Open("YJ")
        Assert.Equal("OK", Said("yujiedan", "taiid", "YJTH", "username", "O'Brien", "udrfnbr", "YJUD", "printer", "anquyu"))
        ' With no Rule call, one pre-bill row goes to area YJSY's printer YJPR with empty content.
        Assert.Equal({"预结单|O'Brien|YJPR|YJSY|YJ大厅|"}, Tickets("YJUD"))
    End Sub

    <Fact>
    Public Sub DayincaidanPrintsTheOrdersDishesUnlessTheRuleSaysNot()
        Open("DY")
        Run("update brinotia_detail set deutnbr='TC1' where derfnbr='DYUD002'")
        Rule("菜单", "是", "否", "否")
        Assert.Equal("OK", Said("dayincaidan", "udrfnbr", "DYUD", "username", "O'Brien", "printer", "DYP9"))
        ' Kitchens and counters are off, so one local row to DYP9 lists only the uncancelled
        ' DYUD001.
        Assert.Equal({"菜单|O'Brien|DYP9|||'DYUD001'"}, Tickets("DYUD"))
        Rule("菜单", "否", "否", "否")
        ' With every flag set to 否, the job answers with this refusal instead of queuing a row.
        Assert.Equal("打印设置中将此单据设置成为不打印状态！", Said("dayincaidan", "udrfnbr", "DYUD", "username", "O'Brien", "printer", "DYP9"))
    End Sub
End Class
