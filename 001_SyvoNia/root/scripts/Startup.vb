' Runs once when the server has started (setting gStartupScript).
Sub Main(ByVal parm As Object)
    hs.WriteLog("Startup", "Startup script ran")
End Sub
