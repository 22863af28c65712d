' The example host: does the application server's part for the business objects. It makes one
' from its ProgId, assigns SAFConnect on SAF_CONNECTION and runs one command a line from standard
' input, printing each result.
Module Program

    ''' <summary>
    ''' Read once at start-up; every object that "open" makes later shares this one connection.
    ''' </summary>
    Private mConnect As New SAFConnection(Environment.GetEnvironmentVariable("SAF_CONNECTION"))
    ''' <summary>
    ''' Stays Nothing until an "open" command succeeds, so any other command before that raises a
    ''' NullReferenceException, which Main prints as an error line.
    ''' </summary>
    Private mObject As ISAFObject

    Sub Main()
        Dim line As String = Console.ReadLine()
        ' Loops until ReadLine returns Nothing at the end of standard input; blank lines are
        ' skipped and print nothing.
        Do While line IsNot Nothing
            If line.Trim() <> "" Then
                Console.WriteLine("> " & line)
                ' A failing command prints its exception message and the loop goes on with the
                ' next line, so one bad command does not end the session.
                Try
                    Console.WriteLine(Text(Run(line.Trim())))
                Catch ex As Exception
                    Console.WriteLine("error: " & ex.Message)
                End Try
            End If
            line = Console.ReadLine()
        Loop
    End Sub

    Private Function Run(line As String) As Object
        ' The limit of 2 keeps everything after the first space as one argument: "set NAME John
        ' Smith" gives the command "set" and the argument "NAME John Smith".
        Dim words As String() = line.Split(" "c, 2)
        Dim arg As String = If(words.Length > 1, words(1), "")
        ' Commands match in any letter case; arguments keep their case.
        Select Case words(0).ToLowerInvariant()
            ' "open <ProgId>": Single throws when no class, or more than one, in the assembly
            ' holding SAFEmployee.EREmployee carries that ProgId.
            Case "open"
                ' As COM would: the class whose ProgId attribute fits.
                Dim t As Type = GetType(SAFEmployee.EREmployee).Assembly.GetTypes().Single(
                    Function(c) c.GetCustomAttributes(GetType(ProgIdAttribute), False).Cast(Of ProgIdAttribute)().Any(Function(a) a.Value = arg))
                mObject = CType(Activator.CreateInstance(t), ISAFObject)
                ' EREmployeeCat creates its data object and fields only when SAFConnect is
                ' assigned, so this assignment has to come before Init.
                mObject.SAFConnect = mConnect
                Return mObject.Init()
            Case "new" : Return mObject.AddNew()
            Case "set"
                ' The argument is split again, so "NAME John Smith" becomes the field NAME and the
                ' value "John Smith"; a missing value assigns "".
                Dim nameValue As String() = arg.Split(" "c, 2)
                mObject.Field(nameValue(0)) = If(nameValue.Length > 1, nameValue(1), "")
                ' The read-back uses only the part before the first dot, so "set
                ' EREMPLOYEECATREL.CODE X" returns the whole linked object, which Text prints as
                ' rows.
                Return mObject.Field(nameValue(0).Split("."c)(0))
            Case "get" : Return mObject.Field(arg)
            Case "save" : Return mObject.Update()
            ' The operands are evaluated left to right, so IsValid runs its checks before the
            ' description attribute is read.
            Case "valid" : Return mObject.IsValid & " " & mObject.Attributes(ISAFObjectAttributeEnum.sbErrorDescription)
            Case "cancel" : Return mObject.CancelUpdate()
            Case "delete" : Return mObject.Delete()
            Case "first" : Return mObject.FirstRec()
            Case "next" : Return mObject.NextRec()
            Case "prev" : Return mObject.PrevRec()
            Case "last" : Return mObject.LastRec()
            Case "find" : Return mObject.Find(arg)
            Case "count" : Return mObject.Count
            ' The enum member name is parsed ignoring case; an unknown name throws and is printed
            ' as an error.
            Case "attr" : Return mObject.Attributes([Enum].Parse(Of ISAFObjectAttributeEnum)(arg, True))
            Case "exec"
                Dim nameID As String() = arg.Split(" "c)
                ' "exec Name 12" passes 12 as pID, and no number passes 0. Because params is
                ' Nothing, EREmployeeCat creates the params itself and stores pID under "ID".
                Return mObject.Execute(nameID(0), Nothing, If(nameID.Length > 1, CInt(nameID(1)), 0))
            Case "merge"
                Dim ids As String() = arg.Split(" "c)
                Dim params As SAFParamsTypeLib.ISAFParams = mConnect.Parent.newISAFParams()
                ' "merge 5 7 9" sets TargetID to 5 and the children ID/1 = 7 and ID/2 = 9. An
                ' empty or non-numeric ID makes CInt throw.
                ParamsValue(params, "TargetID") = CInt(ids(0))
                For i As Integer = 1 To ids.Length - 1
                    ParamsValue(params, "ID", CStr(i)) = CInt(ids(i))
                Next
                Return mObject.Execute("AggregateRecords", params)
            Case "sql"
                ' Only text that starts with "SELECT " (any case, space included) is loaded as a
                ' record object. Everything else goes through ExecuteSQL, and its result is
                ' printed.
                If Not arg.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then Return mConnect.ExecuteSQL(arg)
                Return mConnect.Parent.InitObject(arg)
            ' An unknown command returns a message instead of throwing, so it prints without the
            ' "error:" prefix.
            Case Else
                Return "unknown command " & words(0)
        End Select
    End Function

    ''' <summary>A value as text: a record object as its rows, a two-dimensional array a line for each first index.</summary>
    Private Function Text(value As Object) As String
        If TypeOf value Is ISAFObject Then
            Dim records As ISAFObject = CType(value, ISAFObject)
            ' GetRows(-1, 0) reads every row from the first and moves the cursor past them. Saving
            ' and restoring the bookmark lets later first/next commands go on from where they
            ' were.
            Dim bookmark As Object = records.Bookmark
            Dim rows As Object(,) = records.GetRows(-1, 0)
            records.Bookmark = bookmark
            ' GetRows gives values(field, row), so dimension 1 counts the rows: two records of
            ' three fields print as two lines of three values joined by " | ".
            Return String.Join(vbLf, Enumerable.Range(0, rows.GetLength(1)).Select(Function(r) String.Join(" | ", Enumerable.Range(0, rows.GetLength(0)).Select(Function(c) rows(c, r)))))
        ElseIf TypeOf value Is Object(,) Then
            Dim rows As Object(,) = CType(value, Object(,))
            ' A plain two-dimensional result is read the other way round, with the first index as
            ' the row.
            Return String.Join(vbLf, Enumerable.Range(0, rows.GetLength(0)).Select(Function(r) String.Join(" | ", Enumerable.Range(0, rows.GetLength(1)).Select(Function(c) rows(r, c)))))
        End If
        ' Nothing prints as "(nothing)"; any other value uses its ToString.
        Return If(value Is Nothing, "(nothing)", value.ToString())
    End Function

End Module
