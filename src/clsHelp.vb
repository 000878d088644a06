Namespace PublicClass
    ''' <summary>帮助对象 (MRP_LPRDA 中只声明、未使用的局部变量的类型)</summary>
    Public Class clsHelp
    End Class
End Namespace
