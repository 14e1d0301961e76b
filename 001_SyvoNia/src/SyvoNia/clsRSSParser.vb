' Flattens an XML document, such as an RSS feed, into a DataSet of string tables. ProcessData
' clears state, loads the text and walks the node tree depth-first through ProcessChild and
' Interpret_Node. AddTable routes each text value or attribute to a table named after its
' enclosing parent element, and AddData buffers it in colTables under that table and a column.
' When the walk ends, FlushData_to_DataSet turns the nth buffered value of each column into the
' nth row of its table. All of this state lives in instance fields, which ResetData clears at the
' start of each ProcessData call.
Imports System.Xml
Namespace SyvoNia
''' <summary>
''' Simplistic RSS Parser
''' </summary>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class clsRSSParser
    Implements IDisposable

    ''' <summary>
    ''' One attribute with its prefix-stripped name and value; Interpret_Node skips entries whose s
    ''' is empty.
    ''' </summary>
    Private Structure strAttr
        Dim s As String
        Dim Name As String
        Dim Value As String
    End Structure

    ''' <summary>
    ''' One created table: its suffixed name such as "item:0", the parent InnerXml it was made for,
    ''' and the index used in that suffix.
    ''' </summary>
    Private Structure strUTable
        Dim TableName As String
        Dim InnerXML As String
        Dim Index As Integer
    End Structure

    Private DS As DataSet
    Private DT As DataTable
    Private DR As DataRow
    Private DC As DataColumn
    ''' <summary>
    ''' Context of the last element node seen; a following text or CDATA node reuses it, so its
    ''' value is filed under its element's name in the grandparent's table.
    ''' </summary>
    Private PreTable As String = ""
    Private PreInnerXML As String = ""
    Private PreName As String = ""
    ''' <summary>
    ''' Table last chosen by AddTable; AddData buffers values under this key.
    ''' </summary>
    Private TableName As String = ""
    Private colUTables As List(Of strUTable)
    Private ColumnName As String = ""
    ''' <summary>
    ''' Maps table name to a SortedList of column name to List(Of String), holding values in
    ''' document order until the flush.
    ''' </summary>
    Private colTables As New SortedList

    ''' <summary>
    ''' Returns Nothing if the text is not well-formed XML or loading throws. Otherwise it returns
    ''' the instance's own DataSet, which ResetData disposes on the next call and Dispose disposes
    ''' too.
    ''' </summary>
    Public Function ProcessData(data As String) As DataSet
        Try

            ResetData()

            Dim Doc As New XmlDocument
            Doc.LoadXml(data)
            ' Top-level nodes with children are walked recursively; childless ones, such as an XML
            ' declaration, are interpreted directly.
            Dim nL As XmlNodeList = Doc.ChildNodes
            Dim N As XmlNode
            Dim Siblings As Integer
            Dim lvl As Integer
            For Each N In nL
                If N Is Nothing Then Continue For
                If N.ChildNodes Is Nothing Then
                    Siblings = 0
                Else
                    Siblings = N.ChildNodes.Count
                End If
                If Siblings > 0 Then
                    lvl = lvl + 1
                    ProcessChild(N, lvl)
                    lvl = lvl - 1
                Else
                    Interpret_Node(N, lvl)
                End If
            Next
            ' Rows are built only after the whole tree is read, because one row combines values
            ' from several separate nodes.
            FlushData_to_DataSet()

        Catch ex As Exception
            Return Nothing
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Files one node's data: attribute values, or the node's own Value when there are no
    ''' attributes. Element nodes have no Value, so a plain element only records context, and its
    ''' text child later supplies the value.
    ''' </summary>
    Private Sub Interpret_Node(ByRef r_node As XmlNode, Level As Integer)
        If r_node Is Nothing Then Exit Sub
        Dim A() As strAttr = Nothing
        Dim bNoAttributes As Boolean = False
        Try
            If r_node.Attributes Is Nothing Then
                bNoAttributes = True
            Else
                Dim aa As XmlAttributeCollection = r_node.Attributes
                A = ProcessAttributes(aa)
                If A Is Nothing Then
                    bNoAttributes = True
                ElseIf A.Length < 1 Then
                    bNoAttributes = True
                End If
            End If

            Dim PName As String = ""
            Dim NName As String = ""
            Dim Nval As String = ""
            Dim InnerXML As String = ""
            PName = SplitNodeName(r_node.ParentNode.Name)
            InnerXML = r_node.ParentNode.InnerXml
            NName = SplitNodeName(r_node.Name)
            Nval = r_node.Value
            ' For <item><title>Hi</title></item>, the text node "Hi" takes PreTable "item" and
            ' PreName "title" from its element, so AddData files "Hi" under column title of the
            ' item table.
            If NName.Trim.ToLower = "#text" OrElse NName.Trim.ToLower = "#cdata-section" Then
                PName = PreTable
                InnerXML = PreInnerXML
                NName = PreName
            Else
                PreTable = PName
                PreInnerXML = InnerXML
                PreName = NName

            End If
            If bNoAttributes Then
                ' Covers element nodes without attributes and empty text, which are not stored.
                If String.IsNullOrEmpty(Nval) Then Exit Sub
                AddTable(PName, InnerXML)
                AddData(NName, Nval)

            Else
                AddTable(PName, InnerXML)

                ' Each attribute becomes column element_attribute: <enclosure url="x"/> inside an
                ' item adds "x" under enclosure_url.
                For Each A1 In A
                    If String.IsNullOrEmpty(A1.s) Then Continue For
                    AddData(NName + "_" + A1.Name, A1.Value)
                Next
            End If
        Catch ex As Exception
            MsgBox("R line , " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Drops a namespace prefix, so "media:content" gives "content". A name without a colon comes
    ''' back trimmed, and a null or blank name gives "". With two colons only the middle part is
    ''' kept: "a:b:c" gives "b".
    ''' </summary>
    Private Function SplitNodeName(ByVal sIn As String) As String
        If sIn Is Nothing Then Return ""
        If String.IsNullOrEmpty(sIn.Trim) Then Return ""

        If Not sIn.Contains(":") Then
            Return sIn.Trim
        End If
        Dim aa As String() = sIn.Split(":"c)
        Return aa(1).Trim

    End Function

    ''' <summary>
    ''' Interprets the node itself before its children, so element context is set before its text
    ''' child is seen. An exception shows a message box and ends the walk of that subtree.
    ''' </summary>
    Private Sub ProcessChild(ByRef m_node As XmlNode, Level As Integer)
        Dim nL As XmlNodeList
        Dim N As XmlNode
        Dim Siblings As Integer
        Try
            Interpret_Node(m_node, Level)
            Level = Level + 1
            nL = m_node.ChildNodes
            For Each N In nL
                If N Is Nothing Then Continue For
                If N.ChildNodes Is Nothing Then
                    Siblings = 0
                Else
                    Siblings = N.ChildNodes.Count
                End If
                If Siblings > 0 Then
                    Level = Level + 1
                    ProcessChild(N, Level)
                    Level = Level - 1
                Else
                    Interpret_Node(N, Level)
                End If
            Next
            Level = Level - 1

        Catch ex As Exception
            MsgBox("ProcessChild Line , " & ex.Message)
        End Try


    End Sub

    Private Function ProcessAttributes(ByRef A As XmlAttributeCollection) As strAttr()

        Dim ra As New List(Of strAttr)
        Dim s As String = ""
        ' A missing or empty collection returns Nothing, which Interpret_Node treats the same as
        ' no attributes.
        If A Is Nothing Then Return Nothing
        If A.Count < 1 Then Return Nothing
        Dim Attr As strAttr
        For i = 0 To A.Count - 1
            Dim an As XmlNode = A.Item(i)
            If an Is Nothing Then Continue For
            Attr = Nothing
            Attr.s = ">>> " & SplitNodeName(an.Name) & "=" & an.Value & " <<<"
            Attr.Name = SplitNodeName(an.Name)
            Attr.Value = an.Value
            ra.Add(Attr)
        Next
        Return ra.ToArray

    End Function

    ''' <summary>
    ''' Returns the trimmed part before the first colon, turning a stored name "item:2" back into
    ''' base name "item"; a name without a colon comes back unchanged.
    ''' </summary>
    Private Function StripDigit(ByVal sIn As String) As String
        If sIn Is Nothing Then Return ""
        If String.IsNullOrEmpty(sIn) Then Return ""
        If Not sIn.Contains(":") Then
            Return sIn
        End If
        Dim aa() As String = Split(sIn, ":")
        Return aa(0).Trim

    End Function

    Private Sub ResetData()
        If Not colUTables Is Nothing Then colUTables.Clear()
        TableName = ""
        ColumnName = ""
        PreInnerXML = ""
        PreName = ""
        PreTable = ""
        ' The previous DataSet, possibly already handed to a caller, is disposed here and
        ' replaced.
        If Not DS Is Nothing Then DS.Dispose()
        DS = New DataSet("XML")
        Try
            If Not colTables Is Nothing Then colTables.Clear()
        Catch ex As Exception
            MsgBox("colTables.Clear: " & ex.Message)
        End Try
        Try

        Catch ex As Exception
            MsgBox("DGV Reset: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Selects or creates the table for base name TName. Tables are told apart by their parent's
    ''' InnerXml, so every field of one &lt;item&gt; shares a table, while a second item with
    ''' different content gets a new suffixed table.
    ''' </summary>
    Private Sub AddTable(ByVal TName As String, ByVal InnerXML As String)
        If String.IsNullOrEmpty(TName) Then Exit Sub
        If colUTables Is Nothing Then colUTables = New List(Of strUTable)
        If DS Is Nothing Then DS = New DataSet("XML")
        Dim T As strUTable
        Dim TableFound As Boolean = False

        If Not String.IsNullOrEmpty(InnerXML) Then
            Dim HiIndex As Integer = -1
            ' HiIndex becomes the highest suffix already used for this base name; a match on both
            ' base name and InnerXml reuses that entry's full suffixed name.
            For i = 0 To colUTables.Count - 1
                T = colUTables(i)
                If T.InnerXML = InnerXML Then
                    If StripDigit(T.TableName) = TName Then
                        TableFound = True
                        TName = T.TableName
                        If T.Index > HiIndex Then HiIndex = T.Index
                    End If
                End If
                If StripDigit(T.TableName) = TName Then
                    If T.Index > HiIndex Then HiIndex = T.Index
                End If
            Next
            ' Without a match, a table named base:(HiIndex+1) is added and recorded. For example,
            ' existing item:0 and item:1 lead to item:2, and a first use gives item:0.
            If Not TableFound Then
                Dim Tb As DataTable = Nothing
                Try
                    Tb = DS.Tables(TName & ":" & IIf(HiIndex < 0, "0", HiIndex.ToString))
                Catch ex As Exception
                    Tb = Nothing
                End Try
                If Tb Is Nothing Then
                    T = Nothing
                    HiIndex = HiIndex + 1
                    T.Index = HiIndex
                    T.InnerXML = InnerXML
                    T.TableName = TName & ":" & T.Index.ToString
                    DT = DS.Tables.Add(T.TableName)
                    colUTables.Add(T)
                    TableName = T.TableName
                Else
                    T = Nothing
                    HiIndex = HiIndex + 1
                    T.Index = HiIndex
                    T.InnerXML = InnerXML
                    T.TableName = TName & ":" & T.Index.ToString
                    DT = DS.Tables.Add(T.TableName)
                    colUTables.Add(T)
                    TableName = T.TableName
                End If
            Else
                ' Reuses the matched table; if the DataSet lacks it, TableName and DT are left as
                ' they are.
                DT = Nothing
                Try
                    DT = DS.Tables(TName)
                Catch ex As Exception
                    DT = Nothing
                End Try
                If DT Is Nothing Then
                Else
                    TableName = TName
                End If
            End If
            Exit Sub
        End If

        ' Without InnerXml, the first existing TName:i for i below the recorded-table count is
        ' reused; otherwise TName:0 is created with a fixed placeholder InnerXml.
        For i = 0 To colUTables.Count - 1
            Try
                DT = DS.Tables(TName & ":" & i.ToString)
            Catch ex As Exception
                DT = Nothing
            End Try
            If DT IsNot Nothing Then
                TableName = DT.TableName
                Exit Sub
            End If
        Next
        T = Nothing

        Dim Index As Integer = 0
        T.Index = Index
        T.InnerXML = "xxx"
        T.TableName = TName & ":" & T.Index.ToString
        DT = DS.Tables.Add(T.TableName)
        colUTables.Add(T)
        TableName = T.TableName
        Exit Sub

    End Sub

    ''' <summary>
    ''' Fetches or adds a String column on the current table and makes it the current column.
    ''' </summary>
    Private Sub AddColumn(ByVal CName As String)
        If String.IsNullOrEmpty(CName) Then Exit Sub

        Try
            DC = DT.Columns(CName)
        Catch ex As Exception
            DC = Nothing
        End Try
        If DC Is Nothing Then DC = DT.Columns.Add(CName, GetType(String))
        ColumnName = CName

    End Sub

    ''' <summary>
    ''' An empty column name falls back to DATA, and blank values under DATA are dropped. The column
    ''' is re-selected only when its name differs from the current one. The value is then appended
    ''' to colTables under TableName and CName.
    ''' </summary>
    Private Sub AddData(ByVal CName As String, ByVal Data As String)
        If String.IsNullOrEmpty(CName) Then CName = "DATA"
        If Data Is Nothing Then Data = ""
        If CName = "DATA" And String.IsNullOrEmpty(Data.Trim) Then Exit Sub
        If DT Is Nothing Then Exit Sub
        If DC Is Nothing Then
            AddColumn(CName)
        Else
            If DC.ColumnName <> CName Then
                AddColumn(CName)
            End If

        End If
        If DC Is Nothing Then Exit Sub
        Dim colColumns As SortedList = Nothing
        Try
            ' A missing key in the non-generic SortedList yields Nothing, and the empty bucket is
            ' then created.
            colColumns = CType(colTables.Item(TableName), SortedList)
        Catch ex As Exception
            colColumns = Nothing
        End Try
        If colColumns Is Nothing Then
            colColumns = New SortedList
            colTables.Add(TableName, colColumns)
        End If
        Dim aList As List(Of String) = Nothing
        Try
            aList = CType(colColumns.Item(CName), List(Of String))
        Catch ex As Exception
            aList = Nothing
        End Try
        If aList Is Nothing Then
            aList = New List(Of String)
            colColumns.Add(CName, aList)
        End If
        aList.Add(Data)

    End Sub

    ''' <summary>
    ''' Pivots the buffer into rows: the value at position x of every column lands in bucket "K"+x.
    ''' With title [a, b] and link [l], row 0 gets title a and link l, and row 1 gets only title b.
    ''' </summary>
    Private Sub FlushData_to_DataSet()
        If colTables Is Nothing Then Exit Sub
        Dim aList As SortedList = Nothing
        Dim A As List(Of String)
        Dim Colvalues As New Specialized.OrderedDictionary
        Dim Cols As SortedList
        Dim sVal As String = ""
        Dim sCol As String = ""
        Try
            For i = 0 To colTables.Count - 1
                aList = CType(colTables.GetByIndex(i), SortedList)
                If aList Is Nothing Then Continue For
                DT = Nothing
                DT = CType(DS.Tables.Item(colTables.GetKey(i)), DataTable)
                If DT Is Nothing Then Continue For

                For ii = 0 To aList.Count - 1
                    A = CType(aList.GetByIndex(ii), List(Of String))
                    If A Is Nothing Then Continue For
                    For x = 0 To A.Count - 1
                        sVal = A(x)
                        Cols = Nothing
                        Try
                            Cols = CType(Colvalues.Item("K" & x.ToString), SortedList)
                        Catch ex As Exception
                            Cols = Nothing
                        End Try
                        If Cols Is Nothing Then
                            Cols = New SortedList
                            Colvalues.Add("K" & x.ToString, Cols)
                        End If
                        ' Column names are unique keys within one table's list, so each bucket
                        ' gets at most one value per column.
                        Cols.Add(aList.GetKey(ii), sVal)

                    Next
                Next

                For ii = 0 To Colvalues.Count - 1
                    Cols = CType(Colvalues.Item(ii), SortedList)
                    If Cols Is Nothing Then Continue For
                    ' The first pass writes "" to each column so that any column missing from this
                    ' table is added before the real row is filled.
                    DR = DT.NewRow
                    For x = 0 To Cols.Count - 1
                        sCol = Cols.GetKey(x).ToString
                        sVal = Cols.GetByIndex(x).ToString
                        Try
                            DR.Item(sCol) = ""
                        Catch ex As Exception
                            DT.Columns.Add(sCol)
                        End Try
                    Next
                    DR = DT.NewRow
                    For x = 0 To Cols.Count - 1
                        sCol = Cols.GetKey(x).ToString
                        sVal = Cols.GetByIndex(x).ToString
                        Try
                            DR.Item(sCol) = sVal
                        Catch ex As Exception
                        End Try
                    Next
                    DT.Rows.Add(DR)
                Next
                ' Cleared so the next table's rows start again at K0.
                Colvalues.Clear()
            Next

        Catch ex As Exception
            MsgBox("Flush, line : " & ex.Message)
        End Try
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Also disposes the DataSet last returned by ProcessData.
        If Not Me.disposedValue Then
            If disposing Then
                If Not DS Is Nothing Then DS.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
End Namespace
