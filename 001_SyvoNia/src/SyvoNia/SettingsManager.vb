Imports Scheduler
Namespace SyvoNia
''' <summary>
''' Reads and writes settings by field name on shared fields in the SyvoNia and Scheduler
''' assemblies, so renaming one of those fields breaks every caller that still uses the old name,
''' with no error.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Public Class SettingsManager
    Private Shared SyvoNiaAss As Reflection.Assembly
    Private Shared moduleTypeSyvoNia As Type
    Private Shared moduleTypeSyvoNia2 As Type
    Private Shared schedulerAss As Reflection.Assembly
    Private Shared moduleTypeSched As Type
    Private Shared moduleTypeSched2 As Type

    ''' <summary>
    ''' Failures are logged, not thrown. Only moduleTypeSyvoNia is tested before calling this, so a
    ''' failed load is retried on the next lookup.
    ''' </summary>
    Private Shared Sub Init()
        Try
            SyvoNiaAss = Reflection.Assembly.Load("SyvoNia")
            moduleTypeSyvoNia = SyvoNiaAss.GetType("SyvoNia.Global_Vars")
            moduleTypeSyvoNia2 = SyvoNiaAss.GetType("SyvoNia.Global_Vars2")
            schedulerAss = Reflection.Assembly.Load("Scheduler")
            moduleTypeSched = schedulerAss.GetType("Scheduler.Global_Vars")
            moduleTypeSched2 = schedulerAss.GetType("Scheduler.Global_Vars2")
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "In SettingManager Init:" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

    Private Shared Function GetFieldInfo(ByVal var As String) As Reflection.FieldInfo
        If moduleTypeSyvoNia Is Nothing Then
            Init()
        End If
        GetFieldInfo = Nothing
        Try
            ' The lookup order decides which field wins when two types share a name:
            ' SyvoNia.Global_Vars, Scheduler.Global_Vars, SyvoNia.Global_Vars2, then
            ' Scheduler.Global_Vars2. Only the Scheduler types are searched for public fields.
            GetFieldInfo = moduleTypeSyvoNia.GetField(var, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance)
        Catch ex As Exception

        End Try
        If GetFieldInfo Is Nothing Then
            GetFieldInfo = moduleTypeSched.GetField(var, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        End If
        If GetFieldInfo Is Nothing Then
            GetFieldInfo = moduleTypeSyvoNia2.GetField(var, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance)
        End If
        If GetFieldInfo Is Nothing Then
            GetFieldInfo = moduleTypeSched2.GetField(var, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        End If
    End Function

    Public Shared Sub setVar(ByVal section As String, ByVal var As String, ByVal varValue As Object, Optional ByVal saveInINI As Boolean = True, Optional ByVal inifile As String = "")
        Try
            Dim varInfo As Reflection.FieldInfo = GetFieldInfo(var)
            ' An unknown name is ignored without error; use checkIsVar to tell the cases apart.
            If varInfo Is Nothing Then Return


            ' The value is converted to the field's type first because SetValue rejects a
            ' mismatched type.
            If varInfo.FieldType Is GetType(Boolean) Then varValue = CBool(varValue)
            If varInfo.FieldType Is GetType(String) Then varValue = Convert.ToString(varValue)
            If varInfo.FieldType Is GetType(Integer) Then varValue = Convert.ToInt32(varValue)
            If varInfo.FieldType Is GetType(Double) Then varValue = Convert.ToDouble(varValue)
            If varInfo.FieldType Is GetType(DateTime) Then varValue = CDate(varValue)
            If varInfo.FieldType Is GetType(TimeSpan) AndAlso Not TypeOf varValue Is TimeSpan Then varValue = TimeSpan.Parse(CType(varValue, String))

            ' Passing Nothing as the target works only for shared fields.
            varInfo.SetValue(Nothing, varValue)

            If saveInINI Then
                Select Case var
                    ' Only the saved copy is encrypted and hex-encoded; the field keeps the plain
                    ' text.
                    Case "gSMTPPassword", "gGmailPass", "gPOPPassword", "speakerpass"
                        Dim temp As String = Scheduler.CryptoAPI.EncryptData(CStr(varValue), SyvoNia.Global_Vars.CRYPTO_PW, "", "")
                        varValue = Global_Utils.EncodeHex(temp, Nothing)
                    Case "gLongitude"
                        varValue = varValue.Trim
                        ' The saved longitude has the opposite sign to the field value: "-87.6" is
                        ' stored as "87.6", and "12.5" as "-12.5".
                        If varValue.StartsWith("-") Then
                            varValue = varValue.Substring(1)
                        Else
                            varValue = "-" & varValue
                        End If
                End Select
                ' Any exception, including a failed save, is logged, not thrown, so the field may already
                ' hold the new value when saving fails.
                SyvoNia.Global_Utils.SaveConfigSetting("", section, var, varValue, True, inifile)
            End If
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "In SettingManager setVar " & var & ":" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

    Public Shared Function checkIsVar(ByVal var As String) As Boolean
        Try
            Dim varInfo As Reflection.FieldInfo = GetFieldInfo(var)
            If varInfo Is Nothing Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function getVar(ByVal var As String) As Object
        Try
            Dim varInfo As Reflection.FieldInfo = GetFieldInfo(var)
            ' Zero is also returned for an unknown name or a failed read, so it can't be told from
            ' a stored zero without checkIsVar.
            If varInfo Is Nothing Then Return 0
            Return varInfo.GetValue(Nothing)
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class

End Namespace
