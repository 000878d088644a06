Namespace PublicClass
    ''' <summary>
    ''' CreateDB.GetSqlStr 读取的是加密的嵌入资源; 这里没有解密器, 这类资源在此无法读取。
    ''' </summary>
    Public Class InfoSecurity
        ''' <summary>
        ''' Every call throws NotSupportedException, so any caller passing resource text gets an
        ''' exception, never a decrypted string.
        ''' </summary>
        Public Shared Function Decrypt(ByVal sText As String) As String
            Throw New NotSupportedException("加密的嵌入资源在此无法读取 (no decoder for the encrypted resource here).")
        End Function
    End Class
End Namespace
