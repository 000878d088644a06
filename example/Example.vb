'示例：以桩客户端扮演客户端。插件经启动代码的 Start.Run（试用期检查之后的部分）启动，
'点开“委外退货费用”菜单，先不选供应商点“添加”，再填供应商与三行的退货数量、单价，随后改一行的数量；
'状态栏由桩客户端打印，各行金额与单据总额是插件按 数量×单价 算出后显示在窗体上的。
Module Example
    Sub Main()
        Dim oGui As New SAPbouiCOM.SboGuiApi
        oGui.Connect("0030002C0030002C00530041005000420044005F")
        Dim oApp As SAPbouiCOM.Application = oGui.GetApplication()
        oApp.Company.UserName = "manager"
        ' Start.Run gets the application after the user name is set. The menu click that follows
        ' opens the form, which Main then reaches through Forms.ActiveForm.
        MMS.Start.Run(oApp)
        oApp.ClickMenu("MPS_OEPY")
        Dim oForm As SAPbouiCOM.Form = oApp.Forms.ActiveForm
        Dim sForm As String = oForm.UniqueID
        Console.WriteLine("打开窗体 " & sForm & "：" & oForm.Title)
        Console.WriteLine("点击添加（未选供应商）：" & oApp.ClickItem(sForm, "1"))
        oApp.TypeValue(sForm, "CardCode", "V001")
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
        oMat.AddRow(3) '三个空行（从退货单复制行需公司数据库）
        For Each sLine As String In {"1,R1,1,2,2.5", "2,R1,2,4,2.5", "3,R2,1,3,10"}
            Dim v() As String = sLine.Split(","c)
            oApp.TypeValue(sForm, "Mat", v(1), CInt(v(0)), "OutDoc")
            oApp.TypeValue(sForm, "Mat", v(2), CInt(v(0)), "OutLine")
            oApp.TypeValue(sForm, "Mat", v(3), CInt(v(0)), "NOutQty")
            oApp.TypeValue(sForm, "Mat", v(4), CInt(v(0)), "PriceBefDi")
        Next
        Console.WriteLine("填入三行后：")
        Show(oForm)
        ' Row 2 goes from quantity 4 to 5, so its amount goes from 10 to 12.5 and the total from
        ' 45 to 47.5.
        oApp.TypeValue(sForm, "Mat", "5", 2, "NOutQty")
        Console.WriteLine("第 2 行数量改为 5 后：")
        Show(oForm)
    End Sub

    '窗体上显示的各行数量、单价、金额与单据总额
    Private Sub Show(ByVal oForm As SAPbouiCOM.Form)
        Dim oMat As SAPbouiCOM.Matrix = oForm.Items.Item("Mat").Specific
        ' Cells are read through Specific.String, the text the form shows.
        For i As Integer = 1 To oMat.RowCount
            Console.WriteLine("  第 " & i & " 行：数量 " & oMat.Columns.Item("NOutQty").Cells.Item(i).Specific.String & " × 单价 " &
                              oMat.Columns.Item("PriceBefDi").Cells.Item(i).Specific.String & " = 金额 " & oMat.Columns.Item("LineTotal").Cells.Item(i).Specific.String)
        Next
        Console.WriteLine("  单据总额：" & oForm.Items.Item("DocTotal").Specific.String)
    End Sub
End Module
