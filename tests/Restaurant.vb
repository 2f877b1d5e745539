' A small restaurant of each test's own, its ids beginning with the test's prefix p:
' area pSY (printer pPR) with tables pTH (正用) and pT2 (空台); kitchen pFK (printer pFP) serves the area
' and dish group pUS; counter pCB (printer pCP) takes that kitchen's dishes. Dish pS1 (12.50) is of group pUS,
' pS2 (8.00) of group pUX, which no kitchen serves. Order pUD is open on seat pA1 of table pTH
' with dishes pUD001 (pS1) and pUD002 (pS2), neither printed yet.
Public Module Restaurant
    Public Sub Open(p As String)
        Clear(p)
        Run($"insert into brinotia_sy(syrfnbr,syname,syprnbr) values ('{p}SY','{p}大厅','{p}PR')",
            $"insert into brinotia_th(thrfnbr,thsynbr,thtaiweiflag) values ('{p}TH','{p}SY','正用'),('{p}T2','{p}SY','空台')",
            $"insert into brinotia_fkf(fkrfnbr,fkname,fkprnbr) values ('{p}FK','{p}热菜厨房','{p}FP')",
            $"insert into brinotia_syfrelation(syfsynbr,syffknbr) values ('{p}SY','{p}FK')",
            $"insert into brinotia_sfrelation(sfusnbr,sffknbr) values ('{p}US','{p}FK')",
            $"insert into brinotia_ccb(ccbrfnbr,ccbname,ccbprnbr,ccbprname) values ('{p}CB','{p}出菜口','{p}CP','')",
            $"insert into brinotia_ckrelation(ckfknbr,ckccbnbr) values ('{p}FK','{p}CB')",
            $"insert into brinotia_sp(sprfnbr,spname_cn,spunit,spprice,spusnbr,spkjflag) values ('{p}S1','宫保鸡丁','份',12.5,'{p}US','可见'),('{p}S2','米饭','碗',8,'{p}UX','可见')",
            $"insert into brinotia_dingdan(udrfnbr,udtwh,udthtainum,udflag) values ('{p}UD','{p}TH','{p}A1','进行中')",
            $"insert into brinotia_detail(derfnbr,deudnbr,despnbr,despname,dechuda) values ('{p}UD001','{p}UD','{p}S1','宫保鸡丁','未打印'),('{p}UD002','{p}UD','{p}S2','米饭','未打印')")
    End Sub

    Public Sub Clear(p As String)
        For Each table In {"sy syrfnbr", "th thrfnbr", "fkf fkrfnbr", "syfrelation syfsynbr", "sfrelation sfusnbr", "ccb ccbrfnbr",
                           "ckrelation ckfknbr", "sp sprfnbr", "tcmx tcrfnbr", "dingdan udrfnbr", "detail derfnbr",
                           "dayinduilie ddzhangdanid", "right rtrfnbr", "role rlrfnbr", "udrrrelation coalesce(usnbr,rlnbr)"}
            Dim parts = table.Split(" "c)
            Run($"delete from brinotia_{parts(0)} where {parts(1)} like '{p}%'")
        Next
    End Sub

    ' The ticket rule of a ticket type: local printer, kitchens, counters ('是' or '否').
    Public Sub Rule(type As String, local As String, kitchens As String, counters As String)
        Run($"delete from brinotia_dfcrelation where dfcdjname='{type}'",
            $"insert into brinotia_dfcrelation(dfcdjname,dfcbddy,dfcchuda,dfcccbda) values ('{type}','{local}','{kitchens}','{counters}')")
    End Sub

    ' The print queue rows of an order, oldest first, as type|person|printer|group|to|content.
    Public Function Tickets(order As String) As String()
        Return Rows($"select * from brinotia_dayinduilie where ddzhangdanid='{order}' order by ddrfnbr").
            Select(Function(r) String.Join("|", {"ddtype", "ddperson", "ddprnbr", "ddxnbr", "ddto", "dddesc"}.Select(Function(c) Field(r, c)))).ToArray()
    End Function
End Module
