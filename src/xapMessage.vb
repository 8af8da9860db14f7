' Represents one xAP message in two independent roles. For sending, AddHeader writes the class,
' source, target and UID into a text buffer. Then each AddSection closes any open block and opens
' a named one, AddItem appends name=value lines to the open block, and ToXap returns the buffer
' with a closing brace; calls must come in that order. For receiving, FromXap parses raw text into
' header fields, a case-insensitive map from section name to index and one Collection per section,
' which GetItem, MsgSection and the default property read. The Compare methods match address
' patterns against the parsed header.
Option Explicit On
Option Strict On

Imports System.Text
Public Class XapMessage

    ''' <summary>
    ''' The outgoing text only grows; ToXap reads it without resetting it.
    ''' </summary>
    Private fs As New StringBuilder
    Private sMsgClass As String
    Private sMsgTarget As String
    Private sMsgSource As String
    Private sMsgUID As String
    ''' <summary>
    ''' Stays Nothing until FromXap meets its first "}" line.
    ''' </summary>
    Private SectionCollection() As Collection 'create as a dynamic array of collections
    ''' <summary>
    ''' Maps a lowercased section name to its index in SectionCollection, stored as a string.
    ''' </summary>
    Private SectionNameDictionary As Dictionary(Of String, String)

    Private bSectionAdded As Boolean
    Private bReceivedMessage As Boolean

    ''' <summary>
    ''' Fields start as "Unknown". AddHeader writes a target line whenever the target isn't empty,
    ''' so a sender must set MsgTarget to "" to leave it out.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        SectionNameDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        sMsgTarget = "Unknown"
        sMsgSource = "Unknown"
        sMsgUID = "Unknown"
        sMsgClass = "Unknown"
        bReceivedMessage = False
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        Dim j As Short
        Dim col As Object

        Try

            fs = Nothing
            If bReceivedMessage Then
                SectionNameDictionary = Nothing
                For j = 0 To CShort(UBound(SectionCollection))
                    For Each col In SectionCollection(j)
                        SectionCollection(j).Remove(1)
                    Next col
                    SectionCollection(j) = Nothing
                Next j
            End If
        Catch ex As Exception
            hsWritelogFile("Message ClassTerminate ", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the UID directly after sHead1 with no separator. It ends the header with "}" and
    ''' clears bSectionAdded, so the first AddSection doesn't emit an extra closing brace.
    ''' </summary>
    Public Sub AddHeader()
        Try
            With fs
                .Append(sHead1)
                .Append(sMsgUID)
                .Append(vbLf)
                .Append("class=")
                .Append(sMsgClass)
                .Append(vbLf)
                .Append("source=")
                .Append(sMsgSource)
                .Append(vbLf)
                If sMsgTarget <> "" Then
                    .Append("target=")
                    .Append(sMsgTarget)
                    .Append(vbLf)
                End If
                .Append("}")
                .Append(vbLf)
                bSectionAdded = False
            End With
        Catch ex As Exception
            hsWritelogFile("Message AddHeader ", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' sSection is not used; the line goes into whichever block AddSection opened last, and values
    ''' are written without escaping.
    ''' </summary>
    Public Sub AddItem(ByRef sSection As String, ByRef sItem As String, ByRef sValue As String)
        With fs
            .Append(sItem)
            .Append("=")
            .Append(sValue)
            .Append(Chr(10))
        End With
    End Sub
    ''' <summary>
    ''' For example, AddSection("a"), AddItem, then AddSection("b") gives a, {, the item, }, b, { on
    ''' separate lines; ToXap closes the last block.
    ''' </summary>
    Public Sub AddSection(ByRef sSection As String)
        With fs
            If bSectionAdded Then
                .Append("}")
                .Append(vbLf)
            End If
            .Append(sSection)
            .Append(vbLf)
            .Append("{")
            .Append(vbLf)
            bSectionAdded = True
        End With
    End Sub
    ''' <summary>
    ''' Compares only the part before the first colon, lowercased and split on dots. In either
    ''' address, "*" matches any one part and "&gt;" matches the rest. So a.*.c matches A.b.c, and
    ''' a.&gt; matches a.b.c. Without "&gt;", a match also needs the same number of parts, so a.b
    ''' against a.b.c is False, and an empty address is always False.
    ''' </summary>
    Public Function CompareAddress(ByRef sItem1 As String, ByRef sItem2 As String) As Boolean
        Dim s1() As String
        Dim sM1() As String
        Dim s2() As String
        Dim sM2() As String
        Dim bullseye As Boolean
        Dim i, max As Short

        Try
            If sItem1 <> "" And sItem2 <> "" Then
                s1 = Split(sItem1, ":")
                sM1 = Split(LCase(s1(0)), ".")
                s2 = Split(sItem2, ":")
                sM2 = Split(LCase(s2(0)), ".")
                max = CShort(UBound(sM1))
                If UBound(sM2) < max Then
                    max = CShort(UBound(sM2))
                    bullseye = False
                Else
                    bullseye = UBound(sM2) = max
                End If
                For i = 0 To max 'Ignore inst
                    If sM1(i) = ">" Or sM2(i) = ">" Then
                        CompareAddress = True
                        Exit Function
                    End If
                    If sM1(i) <> "*" And sM2(i) <> "*" And sM1(i) <> sM2(i) Then
                        CompareAddress = False
                        Exit Function
                    End If
                Next i
                CompareAddress = bullseye
            Else
                CompareAddress = False
                Exit Function
            End If
        Catch ex As Exception
            hsWritelogFile("Message CompareAddress ", ex.Message)
            CompareAddress = False
        End Try
    End Function
    ''' <summary>
    ''' Exact comparison ignoring case, with no wildcards.
    ''' </summary>
    Public Function CompareClass(ByRef sClass As String) As Boolean
        CompareClass = LCase(sClass) = LCase(sMsgClass)
    End Function
    Public Function CompareSource(ByRef sSource As String) As Boolean
        CompareSource = CompareAddress(sSource, sMsgSource)
    End Function
    Public Function CompareTarget(ByRef sTarget As String) As Boolean
        CompareTarget = CompareAddress(sTarget, sMsgTarget)
    End Function
    ''' <summary>
    ''' Lines are split on LF, and the first must contain xap-header; otherwise nothing is parsed
    ''' and the fields keep their defaults.
    ''' </summary>
    Public Sub FromXap(ByRef sRawMessage As String)
        Dim i As Short
        Dim col As Short
        Dim j As Short
        Dim sM() As String

        Try
            If sRawMessage = "" Then Exit Sub
            sM = Split(sRawMessage, vbLf)
            If InStr(1, sM(0), "xap-header", vbTextCompare) = 0 Then Exit Sub
            'validate first line
            col = -1
            ' Starting at index 2 skips the header line and the line after it.
            For i = 2 To CShort(UBound(sM))
                ' A "}" line closes a block, and the next line is taken as the name of the
                ' following section, with i moved past it. The "{" line after the name has no "=",
                ' so the item branch ignores it.
                If sM(i) = "}" Then 'New section
                    col = CShort(col + 1)
                    i = CShort(i + 1)
                    ' A repeated section name makes Add throw; the outer Catch logs it and stops
                    ' parsing, keeping what was read so far.
                    SectionNameDictionary.Add(LCase(sM(i)), CStr(col))
                    ReDim Preserve SectionCollection(col)
                    SectionCollection(col) = New Collection
                    bReceivedMessage = True
                Else 'Add to collection
                    Dim s As String = sM(i)
                    j = CShort(InStr(s, "="))
                    ' Before the first "}" the lines are header fields; only uid, class, source
                    ' and target are kept, trimmed, and other keys are dropped.
                    If col < 0 Then 'Just the header
                        If j > 0 Then
                            Dim key, value As String
                            key = LCase(Trim(Left(s, j - 1)))
                            value = Trim(Mid(s, j + 1))
                            If key = "uid" Then
                                sMsgUID = value
                            ElseIf key = "class" Then
                                sMsgClass = value
                            ElseIf key = "source" Then
                                sMsgSource = value
                            ElseIf key = "target" Then
                                sMsgTarget = value
                            End If
                        End If
                    Else
                        If j > 0 Then
                            Dim key, value As String
                            key = LCase(Trim(Left(s, j - 1)))
                            ' The whole line is stored, keyed by its lowercased trimmed name; e.g.
                            ' "Level = 5" is stored under level. A repeated name in one section
                            ' makes Add throw and stops parsing.
                            value = s
                            SectionCollection(col).Add(value, key)
                        End If
                    End If
                End If
            Next i
        Catch ex As Exception
            hsWritelogFile("From XAP ", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the text after the first "=" of the stored line, untrimmed, so "Level = 5" gives "
    ''' 5"; a missing section or item gives "Unknown".
    ''' </summary>
    Public Function GetItem(ByRef sSection As String, ByRef sItem As String) As String
        Dim col As Short
        Dim s As String

        Try
            If SectionNameDictionary.ContainsKey(LCase(sSection)) Then
                col = CShort(SectionNameDictionary.Item(LCase(sSection))) 'now we have the collection
                Try
                    s = CStr(SectionCollection(col).Item(LCase(sItem)))
                    GetItem = Mid(s, InStr(s, "=") + 1)
                Catch ex As Exception
                    GetItem = "Unknown" 'Item not found
                End Try
            Else
                GetItem = "Unknown" 'The section isn't there
            End If
        Catch ex As Exception
            hsWritelogFile("GetItem ", ex.Message)
            GetItem = "Unknown"
        End Try
    End Function
    Public Property MsgClass() As String
        Get
            MsgClass = sMsgClass
        End Get
        Set(ByVal Value As String)
            sMsgClass = Value
        End Set
    End Property
    Public Property MsgSource() As String
        Get
            MsgSource = sMsgSource
        End Get
        Set(ByVal Value As String)
            sMsgSource = Value
        End Set
    End Property
    Public Property MsgTarget() As String
        Get
            MsgTarget = sMsgTarget
        End Get
        Set(ByVal Value As String)
            sMsgTarget = Value
        End Set
    End Property
    Public Property MsgUID() As String
        Get
            MsgUID = sMsgUID
        End Get
        Set(ByVal Value As String)
            sMsgUID = Value
        End Set
    End Property
    ''' <summary>
    ''' Names come back lowercased; with no sections the array holds one empty string rather than
    ''' being empty.
    ''' </summary>
    Public ReadOnly Property MsgSection() As String()
        Get
            Dim i As Short
            Dim SectionName() As String
            Dim kvp As KeyValuePair(Of String, String)
            If SectionNameDictionary.Count = 0 Then
                ReDim Preserve SectionName(0)
                SectionName(0) = ""
            Else
                ReDim SectionName(SectionNameDictionary.Count - 1)
                For Each kvp In SectionNameDictionary
                    SectionName(i) = kvp.Key
                    i = CShort(i + 1)
                Next
            End If
            MsgSection = SectionName
        End Get
    End Property
    ''' <summary>
    ''' Index is the section's number from the name map; entries are whole name=value lines, and an
    ''' out-of-range index or an unparsed message gives Nothing.
    ''' </summary>
    Default Public ReadOnly Property msgCollection(ByVal Index As Short) As Collection
        Get
            Try
                msgCollection = SectionCollection(Index)
            Catch ex As Exception
                msgCollection = Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Adds the brace closing the last open block without storing it, so repeated calls return the
    ''' same text.
    ''' </summary>
    Public Function ToXap() As String
        ToXap = fs.ToString & "}" & Chr(10)
    End Function

End Class
