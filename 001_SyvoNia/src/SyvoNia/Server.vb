Imports System.Data.SQLite
Imports System.Collections.Concurrent

Namespace SyvoNia
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class Server
    Private mvarScriptTimeout As Short
    Sub URLEncode(ByRef stringval As String)
    End Sub
    Sub Transfer(ByRef Path As String)
    End Sub

    ''' <summary>
    ''' Maps "." to the html folder under gExePath. Any other path is returned exactly as given,
    ''' without being resolved.
    ''' </summary>
    Function MapPath(ByRef Path As String) As String
        If Path = "." Then
            MapPath = Scheduler.Global_Vars2.gExePath & "\html"
        Else
            MapPath = Path
        End If
    End Function
    ''' <summary>
    ''' Delegates to WebUtility.HtmlEncode, so characters such as &lt; and &amp; come back as HTML
    ''' entities.
    ''' </summary>
    Function HTMLEncode(ByRef stringval As String) As String
        HTMLEncode = System.Net.WebUtility.HtmlEncode(stringval)
    End Function

    Sub GetLastError()
    End Sub
    Sub Execute(ByRef Path As String)
    End Sub
    ''' <summary>
    ''' Only stores and returns the value; no other code in this class reads it.
    ''' </summary>
    Property ScriptTimeout() As Short
        Get
                ScriptTimeout = Me.mvarScriptTimeout
        End Get
        Set(newvalue As Short)
                Me.mvarScriptTimeout = newvalue
        End Set
    End Property

End Class


End Namespace
