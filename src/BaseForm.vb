Namespace MMS
    ''' <summary>
    ''' 所有插件窗体类的基类: 启动代码把窗体的项目事件和菜单事件转给该窗体的类实例。
    ''' 子类按需覆盖; 这里不做任何处理。
    ''' </summary>
    Public Class BaseForm
        Public Sub New()
        End Sub

        ''' <summary>
        ''' BubbleEvent is ByRef so an override can set it for the caller; the base leaves it
        ''' unchanged.
        ''' </summary>
        Public Overridable Sub ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        End Sub

        Public Overridable Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        End Sub
    End Class
End Namespace
