' Converts voice commands written in a shorthand (parenthesized groups of "|" alternatives,
' bracketed optional text, trailing "*" and "+" repeat marks, words starting with a digit) into
' grammar XML text built from P, OPT, L, RULE and RULEREF elements. ConvertVcmd and ConvertVcmdNew
' each find a parenthesized group, hand it to a list builder (MakeList, or MakeListNew returning a
' VRList), and splice the list's "~name!" marker back into the command. They then pass each
' space-separated word through ConvertNumber, FixRepeat and FixOpt, and FixLists turns markers
' into RULEREF elements. The module counters mLastListNum and mLastListRuleNum are shared by every
' call and nothing here resets them, so generated names keep increasing across conversions.
' DeleteGRMFiles clears generated files from the Grammar folder.
Imports System.Web.HttpUtility
Imports System.IO
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia
Partial Module VR_Utilities

    ''' <summary>
    ''' Suffix for the "RULELST" rules that MakeListNew creates for alternatives containing a
    ''' number; it is incremented after each use.
    ''' </summary>
    Public mLastListRuleNum As Integer
    ''' <summary>
    ''' Shared suffix for the "lisths" list names in MakeListNew and the "RuleHS" rule names in
    ''' ConvertVcmdNew; both increment it, so within a run the two kinds of name never reuse a
    ''' number.
    ''' </summary>
    Public mLastListNum As Integer

  ''' <summary>
  ''' Deletes files in the Grammar folder under gExePath whose names end in .xml or .hs; the Try
  ''' wraps the whole loop, so one failed delete abandons the remaining files silently.
  ''' </summary>
  Public Sub DeleteGRMFiles()
    ' delete any grammar files in the grammar folder, otherwise it grows.
    Dim gdir As String = Scheduler.Global_Vars2.gExePath & "\Grammar"
    Dim theDir As DirectoryInfo = Nothing
    ' If the path is rejected by the DirectoryInfo constructor, the method just returns.
    Try
      theDir = New DirectoryInfo(gdir)
    Catch ex As Exception
      Exit Sub
    End Try

    If theDir IsNot Nothing Then
      Try
        Dim TheFiles() As FileInfo = theDir.GetFiles
        Dim TheFile As FileInfo

        For Each TheFile In TheFiles
          ' Names are lowercased first, so ".XML" and ".Hs" also match.
          If TheFile.Name.ToLower.EndsWith(".xml") Or TheFile.Name.ToLower.EndsWith(".hs") Then
            TheFile.Delete()
          End If
        Next
      Catch ex As Exception
      End Try
    End If
  End Sub

    'Convert between the old hardcoded vcommands and the VoiceRecognitionGrammar format
  'Out = New VR command
  Friend Function ConvertVcmd(ByRef vcmd As String, ByRef mGrammarRules As Text.StringBuilder, ByRef mGrammarRuleNames As String) As String
    ' Returns the converted command as P elements, or "" on Nothing, empty or unbalanced input;
    ' the two ByRef rule arguments are only passed on to MakeList.
    Dim cmd As String = ""
    Dim ncmd As Integer
    Dim ocmd() As String
    Dim scmd As String = ""
    Dim c2 As Short
    Dim r As String = ""
    Dim vcmd0 As String
    Dim isopen As Integer
    Dim iscl As Integer
    Dim p As Integer
    Dim convcmd As String = ""
    Dim X As Integer

    ConvertVcmd = ""
    If vcmd Is Nothing Then
      Exit Function
    End If

    If vcmd = "" Then
      Return ""
    End If
    ' Line breaks become spaces so the whole command is one line before it is split on spaces.
    vcmd0 = vcmd.Replace(vbCrLf, " ")
    vcmd0 = CleanText(vcmd0)
    'do char conversions
    ncmd = Len(vcmd0)
    For X = 1 To ncmd
      c2 = Asc(Mid(vcmd0, X, 1))
      ' A non-letter whose code has bit 0x80 set loses that bit, e.g. code 160 becomes 32, a plain
      ' space.
      If (c2 And &H80) <> 0 AndAlso Not Char.IsLetter(Mid(vcmd0, X, 1), 0) Then
        c2 = c2 And Not &H80S
        Mid(vcmd0, X, 1) = Chr(c2)
      End If
    Next

    ' Padding puts "|" in its own token and separates ")" and "]" from the preceding word, so
    ' "(on|off)" becomes "(on | off )".
    vcmd0 = vcmd0.Replace("|", " | ")
    vcmd0 = vcmd0.Replace(")", " )")
    vcmd0 = vcmd0.Replace("]", " ]")

    X = InStr(1, vcmd0, "(")
    If X = 0 Then GoTo NoOpenParens
openparens:
    'locate matching close paren, need to also look for more open parens and error if not equal
    isopen = X
newclose:
    ' Finds the matching ")" by skipping over nested pairs: in "(a (b ) c )" the first ")" is at 7
    ' but a "(" sits at 4, so the search restarts at 8 and ends at 11; once no "(" follows, p is 0
    ' and the test fails.
    iscl = InStr(isopen + 1, vcmd0, ")")
    p = InStr(isopen + 1, vcmd0, "(")
    If p < iscl And p > isopen Then
      isopen = iscl + 1
      GoTo newclose
    End If
    ' No ")" follows the "(", so the error is logged and nothing is converted.
    If iscl = 0 Then
      WriteMon("Error", "Voice command is missing closing parens "")"":" & vbCrLf & vcmd, "")
      convcmd = ""
      Return ""
    End If
    'convert the list up to the closing paren
    cmd = MakeList(Mid(vcmd0, X, iscl - X + 1), r, mGrammarRules, mGrammarRuleNames)
    'put converted part back into the original string
    vcmd0 = Mid(vcmd0, 1, X - 1) & cmd & Mid(vcmd0, iscl + 1)
    'move on to the next open paren
    X = InStr(X, vcmd0, "(")
    If X Then GoTo openparens
    'convert repeat characters
NoParens:
    ' Every word is converted separately: words starting with a digit go to ConvertNumber, the
    ' rest get repeat and optional conversion.
    ocmd = vcmd0.Split(" ")
    scmd = ""
    For X = 0 To UBound(ocmd)
      If IsNumeric(Mid(ocmd(X), 1, 1)) Then
        'do auto numbers
        ocmd(X) = ConvertNumber(ocmd(X))
      Else
        ocmd(X) = FixRepeat(ocmd(X), "*", "[0$]")
        ocmd(X) = FixRepeat(ocmd(X), "+", "[1$]")
        ocmd(X) = FixOpt(ocmd(X))
      End If
      scmd = scmd & " " & ocmd(X)
    Next
    ' Each word was added with a leading space, so the trim removes the first one.
    vcmd0 = scmd.Trim
    vcmd0 = FixOpt(vcmd0)
    'now convert THESE characters
    vcmd0 = FixLists(vcmd0) 'change all ~listname! to <RULEREF NAME="listname"/>
    convcmd = convcmd & "<P>" & vcmd0 & "</P>" & vbCrLf
    GoTo CntLp
NoOpenParens:
    'There are no parens, so just convert what we have and move on to the next
    vcmd0 = vcmd0.Replace(")", "")
    ocmd = vcmd0.Split(" ")
    scmd = ""
    For X = 0 To UBound(ocmd)
      If IsNumeric(Mid(ocmd(X), 1, 1)) Then
        'do auto numbers
        ocmd(X) = ConvertNumber(ocmd(X))
      Else
        ocmd(X) = FixRepeat(ocmd(X), "*", "[0$]")
        ocmd(X) = FixRepeat(ocmd(X), "+", "[1$]")
        ocmd(X) = FixOpt(ocmd(X))
      End If
      scmd = scmd & " " & ocmd(X)
    Next
    vcmd0 = scmd.Trim
    vcmd0 = FixOpt(vcmd0)
    vcmd0 = FixLists(vcmd0) 'change all ~listname! to <RULEREF NAME="listname"/>
    vcmd0 = "<P>" & vcmd0 & "</P>" & vbCrLf
    convcmd = convcmd & vcmd0 & vbCrLf
CntLp:

  Return convcmd
  End Function

  ''' <summary>
  ''' Returns a VRRule whose RuleCommand holds the P lines, whose RuleList gathers the list rules
  ''' from MakeListNew, and whose Rule holds the command or, with MakeRule, a RULE element wrapping
  ''' it; Nothing is returned for Nothing or empty input.
  ''' </summary>
  Public Function ConvertVcmdNew(ByVal OldFormatIn As String, Optional MakeRule As Boolean = False, Optional RuleName As String = "", Optional TopLevel As Boolean = False, Optional RuleID As Integer = -1) As VRRule
    Dim cmd As String = ""
    Dim ncmd As Integer
    Dim ocmd() As String
    Dim scmd As String = ""
    Dim c2 As Short
    Dim r As String = ""
    Dim vcmd0 As String
    Dim isopen As Integer
    Dim iscl As Integer
    Dim p As Integer
    Dim convcmd As String = ""
    Dim X As Integer
    Dim vRule As New VRRule
    Dim vList As New VRList

    ConvertVcmdNew = Nothing
    If OldFormatIn Is Nothing Then
      Exit Function
    End If
    If RuleName Is Nothing Then RuleName = ""

    If OldFormatIn = "" Then
      Return Nothing
    End If
    vcmd0 = OldFormatIn.Replace(vbCrLf, " ")
    vcmd0 = CleanText(vcmd0)
    'do char conversions
    ncmd = Len(vcmd0)
    For X = 1 To ncmd
      ' A character other than a letter whose code has bit 0x80 set has that bit cleared, keeping
      ' the text in 7-bit codes; a letter such as code 233 is kept.
      c2 = Asc(Mid(vcmd0, X, 1))
      If (c2 And &H80) <> 0 AndAlso Not Char.IsLetter(Mid(vcmd0, X, 1), 0) Then
        c2 = c2 And Not &H80S
        Mid(vcmd0, X, 1) = Chr(c2)
      End If
    Next

    vcmd0 = vcmd0.Replace("|", " | ")
    vcmd0 = vcmd0.Replace(")", " )")
    vcmd0 = vcmd0.Replace("]", " ]")

    X = InStr(1, vcmd0, "(")
    If X = 0 Then GoTo NoOpenParens
openparens:
    'locate matching close paren, need to also look for more open parens and error if not equal
    isopen = X
newclose:
    iscl = InStr(isopen + 1, vcmd0, ")")
    p = InStr(isopen + 1, vcmd0, "(")
    If p < iscl And p > isopen Then
      isopen = iscl + 1
      GoTo newclose
    End If
    If iscl = 0 Then
      ' Unlike ConvertVcmd, this jumps to CntLp with an empty command, so the caller still gets a
      ' rule with the original-text comment and any list rules already built.
      WriteMon("Error", "Voice command is missing closing parens "")"":" & vbCrLf & OldFormatIn, "")
      convcmd = ""
      GoTo CntLp
    End If
    'convert the list up to the closing paren
    vList = MakeListNew(Mid(vcmd0, X, iscl - X + 1), "")
    'put converted part back into the original string
    vcmd0 = Mid(vcmd0, 1, X - 1) & vList.RuleIteration & Mid(vcmd0, iscl + 1)
    vRule.RuleList &= vList.Rule
    vRule.RuleList &= vList.RuleList
    'move on to the next open paren
    X = InStr(X, vcmd0, "(")
    If X Then GoTo openparens
    'convert repeat characters
NoParens:
    ocmd = vcmd0.Split(" ")
    scmd = ""
    For X = 0 To UBound(ocmd)
      If IsNumeric(Mid(ocmd(X), 1, 1)) Then
        'do auto numbers
        ocmd(X) = ConvertNumber(ocmd(X))
      Else
        ocmd(X) = FixRepeat(ocmd(X), "*", "[0$]")
        ocmd(X) = FixRepeat(ocmd(X), "+", "[1$]")
        ocmd(X) = FixOpt(ocmd(X))
      End If
      scmd = scmd & " " & ocmd(X)
    Next
    ' On this path lists are resolved before optional text; the path without parens does not call
    ' FixLists, so any "~name!" there stays as written.
    vcmd0 = FixLists(scmd.Trim) 'convert all lists, make RULEREFs
    vcmd0 = FixOpt(vcmd0) 'convert all optional text
    vRule.Rule &= "<P>" & vcmd0 & "</P>" & vbCrLf
    GoTo CntLp
NoOpenParens:
    'There are no parens, so just convert what we have and move on to the next
    vcmd0 = vcmd0.Replace(")", "")
    ' Undoes the space inserted before "]" earlier, since no list splicing follows on this path.
    vcmd0 = vcmd0.Replace(" ]", "]")
    ocmd = vcmd0.Split(" ")
    scmd = ""
    For X = 0 To UBound(ocmd)
      If IsNumeric(Mid(ocmd(X), 1, 1)) Then
        'do auto numbers
        ocmd(X) = ConvertNumber(ocmd(X))
      Else
        ocmd(X) = FixRepeat(ocmd(X), "*", "[0$]")
        ocmd(X) = FixRepeat(ocmd(X), "+", "[1$]")
        ocmd(X) = FixOpt(ocmd(X))
      End If
      scmd = scmd & " " & ocmd(X)
    Next
    vcmd0 = scmd.Trim
    vcmd0 = FixOpt(vcmd0)
    vcmd0 = "<P>" & vcmd0 & "</P>" & vbCrLf
    vRule.Rule &= vcmd0
CntLp:

    ' RuleCommand keeps the bare P lines before Rule is rebuilt as a RULE element.
    vRule.RuleCommand = vRule.Rule
    If MakeRule Then
      vRule.Rule = ""
      ' An unnamed non-top-level rule gets a generated name, e.g. with mLastListNum at 4 it
      ' becomes "RuleHS4" and the counter moves to 5; an unnamed top-level rule gets only an ID
      ' attribute.
      If RuleName.Trim = "" Then
        If Not TopLevel Then
          RuleName = "RuleHS" & mLastListNum.ToString
          mLastListNum += 1
        End If
      End If
      If TopLevel Then
        If RuleName.Trim = "" Then
          vRule.Rule &= vbCrLf & "<RULE ID=""" & RuleID.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf
        Else
          vRule.Rule &= vbCrLf & "<RULE NAME=""" & RuleName & """ ID=""" & RuleID.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf
        End If
        vRule.Rule &= vbTab
        ' Each line of the command is indented by one tab inside the RULE element.
        vRule.Rule &= vRule.RuleCommand.Replace(vbCrLf, vbCrLf & vbTab)
        vRule.Rule &= vbCrLf & "</RULE>" & vbCrLf
      Else
        vRule.Rule &= vbCrLf & "<RULE NAME=""" & RuleName & """>" & vbCrLf
        vRule.Rule &= vbTab
        vRule.Rule &= vRule.RuleCommand.Replace(vbCrLf, vbCrLf & vbTab)
        vRule.Rule &= vbCrLf & "</RULE>" & vbCrLf
      End If
    End If
    ' The original input is prefixed as an XML comment in every case, whether or not MakeRule is
    ' set.
    vRule.Rule = vbCrLf & "<!-- Original: " & OldFormatIn & " -->" & vbCrLf & vbCrLf & vRule.Rule
    Return vRule
  End Function

  ''' <summary>
  ''' Replaces line breaks with spaces until none remain; the caller's string is changed through
  ''' ByRef and also returned, typed as Object.
  ''' </summary>
  Friend Function StripVBCRLF(ByRef cmd As String) As Object
    Do
      If InStr(1, cmd, vbCrLf) Then
        cmd = FindReplace(cmd, vbCrLf, " ")
      Else
        Exit Do
      End If
    Loop

    Return cmd
  End Function

  ''' <summary>
  ''' Repeats until no "~" remains: "~" is replaced by the opening of a RULEREF element and "!" by
  ''' its close, so "~x!" ends up as a RULEREF naming x; Nothing or blank input gives "".
  ''' </summary>
  Friend Function FixLists(ByVal cmdIn As String) As String
    If cmdIn Is Nothing Then Return ""
    If cmdIn.Trim = "" Then Return ""
    Dim cmd As String = cmdIn

    Do
      If InStr(1, cmd, "~") Then
        cmd = FindReplace(cmd, "~", "<RULEREF NAME=""")
        If InStr(1, cmd, "!") > 0 Then cmd = FindReplace(cmd, "!", """/>")
      Else
        Exit Do
      End If
    Loop

    Return cmd
  End Function


  ''' <summary>
  ''' Turns "[" into OPT and "]" into its closing tag, repeating while both are present; text with
  ''' only one of them is returned unchanged.
  ''' </summary>
  Friend Function FixOpt(ByRef cmd1 As String) As String
    Dim cmd As String = ""

    cmd = cmd1
DoIt:

    If InStr(1, cmd, "[") Then
      If InStr(1, cmd, "]") Then
        cmd = FindReplace(cmd, "[", "<OPT>")
        cmd = FindReplace(cmd, "]", "</OPT>")
        GoTo DoIt
      End If
    End If

    Return cmd
  End Function


  Friend Function FixRepeat(ByVal cmd As String, ByVal ch As String, ByVal rep As String) As String
    ' Any runtime error is skipped and execution continues with the next statement.
    On Error Resume Next
    Dim ss As Integer
    Dim lstr As String = ""
    Dim rstr As String = ""
    Dim fbind As Integer

    On Error Resume Next

    Do
      ss = InStr(1, cmd, ch)
      If ss = 0 Then Exit Do
      ' A mark with no word before it, at position 1 or just after a leading "[", ends the loop
      ' and is left in place.
      If ss = 1 Then Exit Do
      If ss = 2 Then
        If Mid(cmd, 1, 1) = "[" Then
          Exit Do
        End If
      End If

      ' The mark is replaced by a closing tag, OPT for "*" and P for "+", and a matching opening
      ' tag is then inserted before the word.
      lstr = Mid(cmd, 1, ss - 1)
      rstr = Mid(cmd, ss + 1)
      If ch = "*" Then
        cmd = lstr & "</OPT>" & rstr
      Else
        cmd = lstr & "</P>" & rstr
      End If
      ' When the mark follows a ">", the opening tag goes before the nearest "<" to its left; if
      ' none exists the error is logged and "" is returned.
      If Mid(cmd, ss - 1, 1) = ">" Then
        'see about building in the P or OPT tag
        fbind = ss - 2
        Do
          If (Mid(cmd, fbind, 1) = "<") Then Exit Do
          fbind = fbind - 1
          If fbind = 0 Then
            FixRepeat = ""
            WriteMon("Error", "Voice command is missing (: " & cmd, "")
            Exit Function
          End If
        Loop
        lstr = Mid(cmd, 1, fbind - 1)
        rstr = Mid(cmd, fbind)
        If ch = "*" Then
          cmd = lstr & "<OPT MAX=""100""> " & rstr
        Else
          cmd = lstr & "<P MAX=""99""> " & rstr
        End If
      Else
        ' Otherwise the word start is found by scanning back to a space, "|" or "["; "lights*"
        ' finds none, so fbind reaches 0 and the result is the OPT element with MAX 98 around "
        ' lights".
        fbind = ss - 1
        Do
          If Mid(cmd, fbind, 1) = " " Or Mid(cmd, fbind, 1) = "|" Or Mid(cmd, fbind, 1) = "[" Then
            Exit Do
          Else
            fbind = fbind - 1
            If fbind = 0 Then
              Exit Do
            End If
          End If
        Loop
        lstr = Mid(cmd, 1, fbind)
        rstr = Mid(cmd, fbind + 1)
        If ch = "*" Then
          cmd = lstr & "<OPT MAX=""98""> " & rstr
        Else
          cmd = lstr & "<P MAX=""97""> " & rstr
        End If
      End If
    Loop

    Return cmd
  End Function

  'allowed auto number formats:
  ' 3, 3-, 3th, 3-th, 3*, 3+
  Friend Function ConvertNumber(ByRef s1 As String) As String
    Try
      Dim fullnum As String = ""
      Dim th As Boolean
      Dim opt As Boolean
      Dim rep As Boolean
      Dim closeopt As Boolean
      Dim i As Short
      Dim nums As String = ""
      Dim ch As String = ""
      Dim numstring As String = ""

      fullnum = s1
      ' A "th" is removed for conversion and added back after the element as "ith".
      If InStr(1, s1, "th") Then
        th = True
        fullnum = FindReplace(fullnum, "th", "")
      End If
      If s1.EndsWith("*") Then
        'Optional
        opt = True
        fullnum = Mid(s1, 1, Len(s1) - 1)
      End If
      If s1.EndsWith("+") Then
        'Repeating
        rep = True
        fullnum = Mid(s1, 1, Len(s1) - 1)
      End If
      If s1.EndsWith("]") Then
        closeopt = True
        fullnum = Mid(s1, 1, Len(s1) - 1)
      End If
      ' Digit runs are collected and turned into words whenever a non-digit appears; that
      ' character is kept as is.
      For i = 1 To Len(fullnum)
        ch = Mid(fullnum, i, 1)
        If IsNumeric(ch) Then
          nums = nums & ch
        Else
          If nums <> "" Then
            numstring = numstring & NumToWord(CDec(nums)) & " "
            nums = ""
          End If
          numstring = numstring & ch
        End If
      Next
      If nums <> "" Then
        numstring = numstring & " " & NumToWord(CDec(nums))
      End If
      fullnum = "<P PROPNAME=""TYPE_STRING"" VALSTR=""" & fullnum & """>" & numstring & "</P>"
      If th = True Then fullnum = fullnum & "ith"
      If closeopt = True Then fullnum = fullnum & "]"

      Return fullnum

    Catch ex As Exception
      ' Errors, such as a digit run too large for CDec, are logged and give "".
      WriteMon("Error", "Error in number format: " & s1 & vbCrLf, "")
      Return ""
    End Try


  End Function

  ''' <summary>
  ''' Builds one list rule from a group like "(a | b c )": its name is ListName or a generated
  ''' "lisths" name, each "|" alternative becomes a P line inside an L element, and RuleIteration
  ''' carries the "~name!" marker for the caller to splice in.
  ''' </summary>
  Friend Function MakeListNew(ByVal cmdIn As String, Optional ListName As String = "") As VRList
    Dim cmd As String = ""
    Dim ind As Integer
    Dim fndrepeats As Boolean
    Dim ocmd() As String
    Dim scmd As String = ""
    Dim s2 As String = ""
    Dim i As Short
    Dim j As Short
    Dim matches() As String = Nothing
    Dim vList As New VRList

    On Error Resume Next
    If ListName Is Nothing Then ListName = ""


    If ListName.Trim = "" Then
      'no list name given, so make one up
      s2 = "lisths" & mLastListNum.ToString
      mLastListNum += 1
    Else
      s2 = ListName
    End If

    vList.ListNameTop = s2
    ind = 0

    ' All parens are dropped and one ")" is put at the very end, so only the last alternative
    ' carries it and it is stripped at readtok.
    cmdIn = cmdIn.Replace("(", " ")
    cmdIn = cmdIn.Trim
    cmdIn = cmdIn.Replace(")", " ")
    cmdIn = cmdIn.Trim & ")"

    ocmd = cmdIn.Split("|")

    Do
      ' The loop is left by this jump once every alternative is done, or by Exit Do on an empty
      ' alternative.
      If ind > UBound(ocmd) Then GoTo NxtWord
      cmd = ocmd(ind)
readtok:
      If cmd = "" Or cmd = ")" Then Exit Do

      i = InStr(1, cmd, ")")
      If i Then cmd = Mid(cmd, 1, i - 1)       'strip off the closing paren

      matches = cmd.Split(" ")
      cmd = ""

      fndrepeats = False
      For j = 0 To UBound(matches)
        If IsNumeric(Mid(matches(j), 1, 1)) Then
          matches(j) = ConvertNumber(matches(j))
          fndrepeats = True
        Else
          matches(j) = FixRepeat(matches(j), "*", "[0$]")
          matches(j) = FixRepeat(matches(j), "+", "[1$]")
        End If
        cmd = cmd & matches(j) & " "

      Next
      cmd = "<P>" & cmd.Trim & "</P>"
      ' An alternative with a number becomes its own rule, e.g. with mLastListRuleNum at 0 the
      ' list gets a RULEREF to "RULELST0", RuleList gets that RULE around the P line, and the
      ' counter becomes 1.
      If fndrepeats Then
        vList.RuleCommand &= "<RULEREF NAME=" & """RULELST" & mLastListRuleNum.ToString & """" & "/>" & vbCrLf
        vList.RuleList &= "<RULE NAME=" & """RULELST" & mLastListRuleNum.ToString & """" & ">" & vbCrLf
        vList.RuleList &= vbTab & cmd & vbCrLf
        vList.RuleList &= "</RULE>" & vbCrLf & vbCrLf
        mLastListRuleNum += 1
      Else
        vList.RuleCommand &= cmd & vbCrLf
      End If
      ind += 1
    Loop
NxtWord:

    ' RuleCommand lines are indented by a tab inside the L element.
    vList.Rule &= vbCrLf & "<RULE NAME=" & """" & s2 & """>" & vbCrLf
    vList.Rule &= vbTab & "<L>" & vbCrLf & vbTab
    vList.Rule &= vList.RuleCommand.Replace(vbCrLf, vbCrLf & vbTab)
    vList.Rule &= vbTab & "</L>" & vbCrLf
    vList.Rule &= "</RULE>" & vbCrLf
    vList.RuleIteration = "~" & s2 & "!"

    Return vList
  End Function

  ''' <summary>
  ''' Builds words by splitting off groups of 10^12, 10^6, 1000 and 100, naming each group's count
  ''' by a recursive call, then tens and units; 345 gives " three hundred forty  five", with leading
  ''' and doubled spaces kept.
  ''' </summary>
  Friend Function NumToWord(ByRef numstring As Decimal) As String
    Dim r As String = ""
    Dim [rem] As String = ""
    Dim curnum As Decimal
    Dim bd As Decimal
    curnum = numstring

    ' Zero is handled here, because the steps below add nothing for it.
    If curnum = 0 Then Return "zero "
    If curnum > 1.0E+24 Then Return "Too big"

    If curnum >= 1000000000000.0 Then
      bd = Decimal.Floor(curnum / 1000000000000.0)
      [rem] = NumToWord(bd)
      curnum = ((curnum / 1000000000000.0) - Decimal.Floor(curnum / 1000000000000.0)) * 1000000000000.0

      If curnum = 0 Then
        r = r & [rem] & " billion"
      Else
        r = r & [rem] & " billion"
      End If
    End If

    If curnum >= 1000000.0 Then
      bd = Decimal.Floor(curnum / 1000000.0)
      [rem] = NumToWord(bd)
      curnum = ((curnum / 1000000.0) - Decimal.Floor(curnum / 1000000.0)) * 1000000.0

      If curnum = 0 Then
        r = r & [rem] & " million"
      Else
        r = r & [rem] & " million"
      End If
    End If

    If curnum >= 1000.0 Then
      bd = Decimal.Floor(curnum / 1000.0)
      [rem] = NumToWord(bd)
      curnum = ((curnum / 1000.0) - Decimal.Floor(curnum / 1000.0)) * 1000.0

      If curnum = 0 Then
        r = r & [rem] & " thousand"
      Else
        r = r & [rem] & " thousand"
      End If
    End If

    If curnum >= 100.0 Then
      bd = Decimal.Floor(curnum / 100.0)
      [rem] = NumToWord(bd)
      curnum = ((curnum / 100.0) - Decimal.Floor(curnum / 100.0)) * 100.0

      If curnum = 0 Then
        r = r & [rem] & " hundred"
      Else
        r = r & [rem] & " hundred"
      End If
    End If

    If curnum >= 20 Then
      ' The tens digit picks the word: 45 / 10 = 4.5, whose floor 4 gives "forty".
      Select Case Decimal.Floor(curnum / 10)
        Case 2
          r = r & " twenty "
        Case 3
          r = r & " thirty "
        Case 4
          r = r & " forty "
        Case 5
          r = r & " fifty "
        Case 6
          r = r & " sixty "
        Case 7
          r = r & " seventy "
        Case 8
          r = r & " eighty "
        Case 9
          r = r & " ninety "
      End Select
      ' Keeps only the units digit: (4.5 - 4) * 10 = 5.
      curnum = ((curnum / 10) - Decimal.Floor(curnum / 10)) * 10
    End If

    If curnum > 0 Then

      ' Values 1 to 19 are named directly, so the teens are never split into tens and units.
      Select Case curnum
        Case 1
          r = r & " one"
        Case 2
          r = r & " two"
        Case 3
          r = r & " three"
        Case 4
          r = r & " four"
        Case 5
          r = r & " five"
        Case 6
          r = r & " six"
        Case 7
          r = r & " seven"
        Case 8
          r = r & " eight"
        Case 9
          r = r & " nine"
        Case 10
          r = r & " ten"
        Case 11
          r = r & " eleven"
        Case 12
          r = r & " twelve"
        Case 13
          r = r & " thirteen"
        Case 14
          r = r & " fourteen"
        Case 15
          r = r & " fifteen"
        Case 16
          r = r & " sixteen"
        Case 17
          r = r & " seventeen"
        Case 18
          r = r & " eighteen"
        Case 19
          r = r & " nineteen"
      End Select
      curnum = ((curnum / 10) - Decimal.Floor(curnum / 10)) * 10
    End If

    Return r

  End Function

End Module
End Namespace
