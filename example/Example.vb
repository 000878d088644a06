'示例：以桩客户端扮演客户端。插件经启动代码的 Start.Run（试用期检查之后的部分）启动，
'点开“班组设置”菜单，先不填班组名称点“添加”，再填写后点“添加”，状态栏与消息框由桩客户端打印。
Module Example
    Sub Main()
        Dim oGui As New SAPbouiCOM.SboGuiApi
        oGui.Connect("0030002C0030002C00530041005000420044005F")
        Dim oApp As SAPbouiCOM.Application = oGui.GetApplication()
        oApp.Company.UserName = "manager"
        MMS.Start.Run(oApp)
        oApp.ClickMenu("MPS_TEAM")
        Dim oForm As SAPbouiCOM.Form = oApp.Forms.ActiveForm
        Console.WriteLine("打开窗体 " & oForm.UniqueID & "：" & oForm.Title)
        oApp.TypeValue(oForm.UniqueID, "Code", "T01")
        Console.WriteLine("点击添加（班组名称为空）：" & oApp.ClickItem(oForm.UniqueID, "1"))
        oApp.TypeValue(oForm.UniqueID, "Shift", "早班")
        Console.WriteLine("点击添加：" & oApp.ClickItem(oForm.UniqueID, "1"))
        Console.WriteLine("消息框：" & String.Join(" | ", oApp.MessageBoxes))
    End Sub
End Module
