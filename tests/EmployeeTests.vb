''' <summary>
''' Each test opens an EREmployee on emptied tables and checks it against the database: navigation,
''' saves that fill codes and copy them to the linked WRPERSON row, the uniqueness of Code and
''' IdentityCode, validation, deletion while a WRPERSON row still links, merges that move or remove
''' payroll rows, type attributes, and edits through dotted field names. SAFOPTION rows inserted
''' partway through a test affect the next Update without reopening the object.
''' </summary>
Public Class EmployeeTests
    Inherits Db

    <Fact> Public Sub OpenAndBrowse()
        ' The inserts run in the order B, A, C, so their IDs are 1 to 3, and the WRPERSON row ties
        ' Adams (A) to worker 9.
        Sql("INSERT INTO EREMPLOYEE (CODE, SURNAME) VALUES ('B', 'Brown'), ('A', 'Adams'), ('C', 'Clark')")
        Sql("INSERT INTO WRPERSON (IDEREMPLOYEE, IDWORKER) VALUES (2, 9)")
        Dim e As ISAFObject = Open(New EREmployee)
        Assert.Equal(Of Object)(3, e.Count)
        e.Order = "CODE"
        e.Requery()
        Assert.Equal(Of Object)("A", e.Field("Code"))
        Assert.Equal(Of Object)(9, e.Field("WRPERSON").Field("IDWORKER"))
        Assert.True(e.NextRec())
        ' The bookmark is taken on B, the second record in CODE order, and brings the object back
        ' there after it has run past the end.
        Dim mark As Object = e.Bookmark
        Assert.True(e.LastRec())
        Assert.False(e.NextRec())
        Assert.True(e.EOF)
        e.Bookmark = mark
        Assert.Equal(Of Object)("B", e.Field("Code"))
        ' Move(-1) goes from B back to A, and PrevRec from the first record fails and sets BOF.
        Assert.True(e.Move(-1))
        Assert.False(e.PrevRec())
        Assert.True(e.BOF)
        Assert.True(e.Find("SURNAME='Clark'"))
        Assert.Equal(Of Object)("C", e.Field("Code"))
        ' The array is indexed by field and then by row, so (0, 1) is the CODE of the second row
        ' in CODE order, B.
        Assert.Equal(Of Object)("B", e.GetRows(2, 0, "CODE")(0, 1))
        ' The filter takes effect only on Requery, and leaving out A leaves two records.
        e.Filter = "CODE<>'A'"
        e.Requery()
        Assert.Equal(Of Object)(2, e.Count)
    End Sub

    <Fact> Public Sub SaveFillsCodesClearsFlagAndCopiesCodesToPayrollPerson()
        Dim e As ISAFObject = Open(New EREmployee)
        e.AddNew()
        e.Field("Code") = "E1"
        e.Field("SYS_FLAGS") = 260
        Assert.True(e.Update())
        ' A save of 260 comes back as 4, so the 256 bit is cleared and bit 4 is kept, while 5
        ' later stays 5 because it has no 256 bit.
        Assert.Equal(Of Object)(4, e.Field("SYS_FLAGS"))
        Assert.IsType(Of Date)(e.Field("TS"))
        Assert.Equal(Of Object)(36, Len(e.Field("DXCode")))
        Assert.Equal(Of Object)(36, Len(e.Field("ExportCode")))
        Assert.Equal(Of Object)(e.Field("DXCode"), Value("SELECT DXCODE FROM EREMPLOYEE"))
        ' The WRPERSON row exists only from here on, so only the second save copies Code and
        ' DXCode into it.
        Sql("INSERT INTO WRPERSON (IDEREMPLOYEE) VALUES (1)")
        e.Field("Code") = "E2"
        e.Field("SYS_FLAGS") = 5
        Assert.True(e.Update())
        Assert.Equal(Of Object)(5, e.Field("SYS_FLAGS"))
        Assert.Equal(Of Object)("E2", Value("SELECT CODE FROM WRPERSON"))
        Assert.Equal(Of Object)(e.Field("DXCode"), Value("SELECT DXCODE FROM WRPERSON"))
        e.Field("Code") = New String("E"c, 128)
        ' A 128-character code makes the save fail, and WRPERSON still holds E2, so a failed save
        ' copies nothing.
        Assert.False(e.Update())
        Assert.Equal(Of Object)("E2", Value("SELECT CODE FROM WRPERSON"))
    End Sub

    <Fact> Public Sub UpdateRegisterXMLSetsDXCodeToCode()
        Dim e As ISAFObject = Open(New EREmployee)
        Add(e, "E1")
        Dim dxCode As Object = e.Field("DXCode")
        e.Field("Code") = "E2"
        e.Update()
        ' Without the option, changing Code leaves DXCode as it was.
        Assert.Equal(Of Object)(dxCode, e.Field("DXCode"))
        Sql("INSERT INTO SAFOPTION VALUES ('GDocument', 'UpdateRegisterXML', '1')")
        e.Update()
        ' Once the option is set, an Update with no field changed still rewrites DXCODE to the
        ' current Code.
        Assert.Equal(Of Object)("E2", Value("SELECT DXCODE FROM EREMPLOYEE"))
    End Sub

    <Fact> Public Sub DuplicateCodeIsRefused()
        Dim e As ISAFObject = Open(New EREmployee)
        Assert.True(Add(e, "E1"))
        Assert.False(Add(e, "e1"))
        ' The refused record doesn't stay in the object's set, so Count is still 1.
        Assert.Equal(Of Object)(1, e.Count)
        Assert.Equal(Of Object)(1, Value("SELECT COUNT(*) FROM EREMPLOYEE"))
    End Sub

    <Fact> Public Sub IdentityCodeIsUniqueUnlessAllowRepeatedID()
        Dim e As ISAFObject = Open(New EREmployee)
        e.AddNew()
        e.Field("Code") = "E1"
        e.Field("IdentityCode") = "123"
        Assert.True(e.Update())
        ' Saving the same record again with its own IdentityCode succeeds, so the check leaves out
        ' the record being saved.
        Assert.True(e.Update())
        e.AddNew()
        e.Field("Code") = "E2"
        e.Field("IdentityCode") = "123"
        Assert.False(e.Update())
        Sql("INSERT INTO SAFOPTION VALUES ('Wages', 'AllowRepeatedID', '1')")
        e.AddNew()
        e.Field("Code") = "E2"
        e.Field("IdentityCode") = "123"
        ' With the option set, a second employee may share IdentityCode 123.
        Assert.True(e.Update())
    End Sub

    <Fact> Public Sub ValidateNeedsCode()
        Dim e As ISAFObject = Open(New EREmployee)
        e.AddNew()
        Assert.False(e.IsValid)
        ' The same error text is read here through sbErrorDescription.
        Assert.Equal(Of Object)("Code must have a value", e.Attributes(ISAFObjectAttributeEnum.sbErrorDescription))
        e.Field("Code") = "E1"
        Assert.True(e.IsValid)
    End Sub

    <Fact> Public Sub DeleteIsRefusedWhilePayrollPersonLinks()
        Sql("INSERT INTO EREMPLOYEE (CODE) VALUES ('E1'), ('E2')")
        Sql("INSERT INTO WRPERSON (IDEREMPLOYEE) VALUES (1)")
        Dim e As ISAFObject = Open(New EREmployee)
        e.Order = "ID"
        e.Requery()
        ' Deleting E1, which a WRPERSON row links to, throws instead of returning False.
        Dim refused As Exception = Assert.ThrowsAny(Of Exception)(Function() e.Delete())
        Assert.Equal(Of Object)("The employee is linked to a payroll person and cannot be deleted", refused.Message)
        e.NextRec()
        Assert.True(e.Delete())
        Assert.Equal(Of Object)("E1", Value("SELECT string_agg(CODE, ',') FROM EREMPLOYEE"))
    End Sub

    <Fact> Public Sub MergeMergesPayrollPersonIntoTargetsPerson()
        Sql("INSERT INTO EREMPLOYEE (CODE) VALUES ('T'), ('S')")
        ' The target T owns WRPERSON 1 with worker 1, and the source S owns WRPERSON 2, which has
        ' a timesheet, an account row, a holdback and an employee comment.
        Sql("INSERT INTO WRPERSON (IDEREMPLOYEE, IDWORKER) VALUES (1, 1), (2, 2)")
        Sql("INSERT INTO WRPERSONTIMESHEET (IDWRPERSON) VALUES (2)")
        Sql("INSERT INTO WRPERSONACCOUNT (IDWRPERSON) VALUES (2)")
        Sql("INSERT INTO WRPERSONHOLDBACK (IDWRPERSON, IDWORKER) VALUES (2, 2)")
        Sql("INSERT INTO GRCOMMENT (IDEREMPLOYEE) VALUES (2)")
        Dim e As ISAFObject = Open(New EREmployee)
        Dim params As ISAFParams = Nothing
        ' The call with params Nothing and 2 returns False but leaves params holding source 2,
        ' which the next call merges into target 1.
        Assert.False(e.Execute("AggregateRecords", params, 2))
        ParamsValue(params, "TargetID") = 1
        Assert.True(e.Execute("AggregateRecords", params))
        Assert.Equal(Of Object)(1, Value("SELECT IDEREMPLOYEE FROM GRCOMMENT"))
        ' Only WRPERSON 1 is left, still tied to employee 1 and worker 1, so the source's payroll
        ' person is merged away rather than moved.
        Assert.Equal(Of Object)("1:1:1", Value("SELECT string_agg(ID || ':' || IDEREMPLOYEE || ':' || IDWORKER, ',') FROM WRPERSON"))
        ' The timesheet, account and holdback rows of the source payroll person are all gone.
        Assert.Equal(Of Object)(0, Value("SELECT (SELECT COUNT(*) FROM WRPERSONTIMESHEET) + (SELECT COUNT(*) FROM WRPERSONACCOUNT) + (SELECT COUNT(*) FROM WRPERSONHOLDBACK)"))
        Assert.Equal(Of Object)("T", Value("SELECT CODE FROM SAFLOG WHERE IDRECORD=1 AND SAFTYPE='EREmployee'"))
    End Sub

    <Fact> Public Sub MergeReattachesPayrollPersonWhenTargetHasNone()
        Sql("INSERT INTO EREMPLOYEE (CODE) VALUES ('T'), ('S')")
        Sql("INSERT INTO WRPERSON (IDEREMPLOYEE) VALUES (2)")
        Assert.True(Merge(Open(New EREmployee), 1, 2))
        ' With no WRPERSON row on the target, the source's row is re-pointed to employee 1 instead
        ' of being removed.
        Assert.Equal(Of Object)(1, Value("SELECT IDEREMPLOYEE FROM WRPERSON WHERE ID=1"))
    End Sub

    <Fact> Public Sub MergeIntoMissingTargetChangesNothing()
        Sql("INSERT INTO EREMPLOYEE (CODE) VALUES ('S')")
        Sql("INSERT INTO WRPERSON (IDEREMPLOYEE) VALUES (1)")
        ' The target 9 doesn't exist, so the merge returns False and leaves both the WRPERSON link
        ' and the log untouched.
        Assert.False(Merge(Open(New EREmployee), 9, 1))
        Assert.Equal(Of Object)(1, Value("SELECT IDEREMPLOYEE FROM WRPERSON"))
        Assert.Equal(Of Object)(0, Value("SELECT COUNT(*) FROM SAFLOG"))
    End Sub

    <Fact> Public Sub DescribeType()
        Dim e As ISAFObject = Open(New EREmployee)
        Dim indexes As ISAFParams = e.Attributes(ISAFObjectAttributeEnum.sbClusteredIndexes)
        ' The index U_EREmployee_CODE lists CODE as its first field.
        Assert.Equal(Of Object)("CODE", ParamsValue(indexes, "U_EREmployee_CODE", "Field_1"))
        Assert.Equal(Of Object)(78, e.Attributes(ISAFObjectAttributeEnum.sbDependencies).GetLength(0))
        Assert.False(e.Attributes(ISAFObjectAttributeEnum.sbWrite))
        Assert.True(e.Attributes(ISAFObjectAttributeEnum.sbHaveDetails))
        Assert.Equal(Of Object)(44, e.Attributes(ISAFObjectAttributeEnum.sbSecurity))
        e.AddNew()
        Assert.True(e.Attributes(ISAFObjectAttributeEnum.sbNewRecord))
    End Sub

    <Fact> Public Sub EditLinkedRecordThroughDottedName()
        Sql("INSERT INTO EREMPLOYEE (CODE) VALUES ('E1')")
        Sql("INSERT INTO WRPERSON (IDEREMPLOYEE, IDWORKER) VALUES (1, 0)")
        Dim e As ISAFObject = Open(New EREmployee)
        ' The dotted name writes into the linked WRPERSON object, and the string "7" is stored as
        ' the number 7 on Update.
        e.Field("WRPERSON.IDWORKER") = "7"
        Assert.True(e.Update())
        Assert.Equal(Of Object)(7, Value("SELECT IDWORKER FROM WRPERSON"))
    End Sub
End Class
