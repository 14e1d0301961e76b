Namespace SyvoNia
    ''' <summary>
    ''' One message waiting in SendMail's queue.
    ''' </summary>
    Class emailinfo
        Public addr_to As String = ""
        Public addr_from As String = ""
        Public subject As String = ""
        Public body As String = ""
        Public file As String = ""
        Public mcc As String = ""
        Public mbcc As String = ""
    End Class
End Namespace
