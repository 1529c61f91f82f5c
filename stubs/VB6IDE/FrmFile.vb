' Part of the stand-in for the Visual Basic 6 IDE (no VB6 here): reads the Begin … End blocks of a
' .frm, .ctl or .dob file, answers a property missing from the file with VB6's default, and writes
' the changed properties back into the file.
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' A Begin … End block of a form file (the form itself or a control), or a BeginProperty group.
''' </summary>
Friend Class FrmBlock
    Friend Const Twips As Integer = 15
    Private Shared ReadOnly VB6Names As String() = {"HelpContextID", "ToolTipText", "TabIndex", "Caption", "Index", "ScaleMode", "BorderStyle"}

    Friend ClassName As String = ""
    Friend Name As String = ""
    Friend IsRoot As Boolean
    Friend Depth As Integer
    Friend ReadOnly Props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend LineOf As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Friend EndOfProps As Integer = -1
    Friend ReadOnly Changed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Groups As New List(Of FrmBlock)
    Friend ReadOnly Blocks As New List(Of FrmBlock)

    ''' <summary>
    ''' The form block of the file's lines (Nothing for a module or class) and, through vbName,
    ''' the value of its Attribute VB_Name line.
    ''' </summary>
    Friend Shared Function Parse(ByVal lines As IList(Of String), ByRef vbName As String) As FrmBlock
        Dim stack As New Stack(Of FrmBlock), root As FrmBlock = Nothing
        For i = 0 To lines.Count - 1
            Dim t = lines(i).Trim()
            If t.StartsWith("Attribute VB_Name") Then vbName = ParseValue(t.Substring(t.IndexOf("="c) + 1))
            If root IsNot Nothing AndAlso stack.Count = 0 Then Continue For
            Dim words = t.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Continue For
            If (words(0) = "Begin" AndAlso words.Length > 2) OrElse (words(0) = "BeginProperty" AndAlso stack.Count > 0) Then
                Dim b As New FrmBlock With {.Depth = stack.Count + 1, .Name = words(words.Length - 1)}
                If words(0) = "BeginProperty" Then
                    b.Name = words(1)
                    stack.Peek().Groups.Add(b)
                ElseIf stack.Count = 0 Then
                    root = b
                    b.IsRoot = True
                Else
                    stack.Peek().Blocks.Add(b)
                    If stack.Peek().EndOfProps < 0 Then stack.Peek().EndOfProps = i
                End If
                If words(0) = "Begin" Then b.ClassName = words(1).Substring(words(1).LastIndexOf("."c) + 1)
                stack.Push(b)
            ElseIf stack.Count > 0 AndAlso (words(0) = "End" OrElse words(0) = "EndProperty") Then
                If stack.Peek().EndOfProps < 0 Then stack.Peek().EndOfProps = i
                stack.Pop()
            ElseIf stack.Count > 0 AndAlso t.Contains("=") Then
                ' Key = Value 'comment; "Object.ToolTipText" is the ToolTipText of a button or panel.
                Dim key = t.Substring(0, t.IndexOf("="c)).Trim().Replace("Object.", "")
                stack.Peek().Props(key) = ParseValue(t.Substring(t.IndexOf("="c) + 1))
                stack.Peek().LineOf(key) = i
            End If
        Next
        Return root
    End Function

    ''' <summary>
    ''' A quoted string ("" inside stands for "), else a number, else the text before any comment.
    ''' </summary>
    Friend Shared Function ParseValue(ByVal text As String) As Object
        text = text.Trim()
        Dim quoted = Regex.Match(text, "^""((?:[^""]|"""")*)""")
        If quoted.Success Then Return quoted.Groups(1).Value.Replace("""""", """")
        If text.Contains("'") Then text = text.Substring(0, text.IndexOf("'"c)).Trim()
        Dim n As Integer, d As Double
        If Integer.TryParse(text, n) Then Return n
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return text
    End Function

    Private Shared Function FormatValue(ByVal value As Object) As String
        If TypeOf value Is String Then Return """" & CStr(value).Replace("""", """""") & """"
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The value in the file, else VB6's default; raises, as VB6 does, for a property this type
    ''' of object does not have.
    ''' </summary>
    Friend Function Prop(ByVal key As String) As Object
        If Props.ContainsKey(key) Then Return Props(key)
        Dim c = "," & ClassName & ","
        Select Case key.ToLowerInvariant()
            Case "name" : Return Name
            Case "index" : If Not IsRoot Then Return -1
            Case "caption"
                If ",Form,MDIForm,PropertyPage,Label,CommandButton,CheckBox,OptionButton,Frame,Menu,".Contains(c) Then Return ""
                If ClassName = "SSTab" Then Return Prop("TabCaption(" & CStr(Prop("Tab")) & ")")
            Case "tabindex" : If Not IsRoot AndAlso Not ",Menu,Line,Shape,Image,Timer,".Contains(c) Then Return 0
            Case "tooltiptext" : If Not IsRoot AndAlso Not ",Menu,Line,Shape,Timer,".Contains(c) Then Return ""
            Case "helpcontextid" : If Not ",UserControl,UserDocument,Label,Line,Shape,Image,Timer,".Contains(c) Then Return 0
            Case "left", "top" : If IsRoot Then Return 0
            Case "width" : If IsRoot Then Return Num("ClientWidth") + 2 * Num("ClientLeft")
            Case "height" : If IsRoot Then Return Num("ClientHeight") + Num("ClientTop") + Num("ClientLeft")
            Case "scalemode" : If IsRoot Then Return 1
            Case "borderstyle" : If IsRoot Then Return If(ClassName = "Form", 2, 0)
            Case "scalewidth" : If IsRoot Then Return Num("ClientWidth")
            Case "scaleheight" : If IsRoot Then Return Num("ClientHeight")
            Case "tab" : If ClassName = "SSTab" Then Return 0
            Case "tabs", "tabsperrow" : If ClassName = "SSTab" Then Return 3
            Case "tabheight" : If ClassName = "SSTab" Then Return 529
        End Select
        If ClassName = "SSTab" AndAlso key.StartsWith("TabCaption(", StringComparison.OrdinalIgnoreCase) Then Return "Tab " & key.Substring(11).TrimEnd(")"c)
        Throw New ArgumentException("Invalid procedure call or argument")
    End Function

    Friend Function PropOr(ByVal key As String, ByVal dflt As Object) As Object
        If Props.ContainsKey(key) Then Return Props(key)
        Return dflt
    End Function

    Friend Function Num(ByVal key As String) As Integer
        Return CInt(PropOr(key, 0))
    End Function

    ''' <summary>
    ''' Sets a property this type of object has (raises for another), to be written by Save under
    ''' the name as the file or VB6 spells it.
    ''' </summary>
    Friend Sub SetProp(ByVal key As String, ByVal value As Object)
        If Not Props.ContainsKey(key) Then Prop(key)
        key = If(Props.Keys.Concat(VB6Names).FirstOrDefault(Function(n) String.Equals(n, key, StringComparison.OrdinalIgnoreCase)), key)
        Props(key) = value
        Changed.Add(key)
    End Sub

    ''' <summary>
    ''' Puts the changed properties of this block and of the blocks inside it into the lines of its
    ''' file: a property line is replaced, a new one goes in alphabetical order among the others.
    ''' Later lines are edited first, so the line numbers of earlier ones stay right.
    ''' </summary>
    Friend Sub Save(ByVal lines As List(Of String))
        For i = Blocks.Count - 1 To 0 Step -1
            Blocks(i).Save(lines)
        Next
        Dim inserts As New List(Of KeyValuePair(Of Integer, String))
        For Each key In Changed
            Dim text = Space(3 * Depth) & key.PadRight(15) & " =   " & FormatValue(Props(key))
            If LineOf.ContainsKey(key) Then
                lines(LineOf(key)) = text
            Else
                Dim at = LineOf.Where(Function(p) String.Compare(p.Key, key, True) > 0).Select(Function(p) p.Value).DefaultIfEmpty(EndOfProps).Min()
                inserts.Add(New KeyValuePair(Of Integer, String)(at, text))
            End If
        Next
        For Each p In inserts.OrderByDescending(Function(x) x.Key)
            lines.Insert(p.Key, p.Value)
        Next
    End Sub

    ''' <summary>
    ''' After a save: takes the line numbers of the block read again from the written file.
    ''' </summary>
    Friend Sub Saved(ByVal written As FrmBlock)
        LineOf = written.LineOf
        EndOfProps = written.EndOfProps
        Changed.Clear()
        For i = 0 To Blocks.Count - 1
            Blocks(i).Saved(written.Blocks(i))
        Next
    End Sub
End Class
