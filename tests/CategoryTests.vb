''' <summary>
''' Each test runs on the emptied tables that Db prepares, where identities restart at 1, so rows
''' inserted here can be referred to by the IDs 1 and 2. Each test opens an EREmployeeCat through
''' Db.Open and checks it against the database: browsing and linked relations, saving and
''' uniqueness, validation, merging with AggregateRecords, the type's attributes, and deletion.
''' </summary>
Public Class CategoryTests
    Inherits Db

    <Fact> Public Sub OpenAndBrowse()
        Sql("INSERT INTO EREMPLOYEECAT (CODE) VALUES ('K1'), ('K2')")
        ' The categories were given IDs 1 and 2, so this relation links K2 to employee 5.
        Sql("INSERT INTO EREMPLOYEECATREL (IDEREMPLOYEECAT, IDEREMPLOYEE) VALUES (2, 5)")
        Dim c As ISAFObject = Open(New EREmployeeCat)
        Assert.Equal(Of Object)(2, c.Count)
        Assert.True(c.Find("CODE='K2'"))
        ' The linked object follows the current record, so after Find lands on K2 it shows K2's
        ' relation.
        Assert.Equal(Of Object)(5, c.Field("EREMPLOYEECATREL").Field("IDEREMPLOYEE"))
        Assert.True(c.FirstRec())
        Assert.Equal(Of Object)("K1", c.Field("Code"))
    End Sub

    <Fact> Public Sub SaveFillsDXCodeAndRefusesDuplicateCode()
        Dim c As ISAFObject = Open(New EREmployeeCat)
        Assert.True(Add(c, "K1"))
        Assert.Equal(Of Object)(36, Len(Value("SELECT DXCODE FROM EREMPLOYEECAT")))
        ' "k1" differs from K1 only in case and is refused, so the uniqueness check ignores case.
        Assert.False(Add(c, "k1"))
        Assert.Equal(Of Object)("Code - must be unique", c.Attributes(ISAFObjectAttributeEnum.SAFAttribErrorText))
        Assert.Equal(Of Object)(1, Value("SELECT COUNT(*) FROM EREMPLOYEECAT"))
    End Sub

    <Fact> Public Sub ValidateNeedsCodeAndExistingEmployees()
        Sql("INSERT INTO EREMPLOYEE (CODE) VALUES ('E1')")
        Sql("INSERT INTO EREMPLOYEECAT (CODE) VALUES ('K1'), ('')")
        Sql("INSERT INTO EREMPLOYEECATREL (IDEREMPLOYEECAT, IDEREMPLOYEE) VALUES (1, 1)")
        Dim c As ISAFObject = Open(New EREmployeeCat)
        ' Ordering by ID puts K1 first and the category with the empty code second, so NextRec
        ' reaches it below.
        c.Order = "ID"
        c.Requery()
        Assert.True(c.IsValid)
        Sql("INSERT INTO EREMPLOYEECATREL (IDEREMPLOYEECAT, IDEREMPLOYEE) VALUES (1, 9)")
        ' No Requery runs after this insert, yet IsValid now fails, so the relation check reads
        ' the database when it is called.
        Assert.False(c.IsValid)
        Assert.Equal(Of Object)("Employee category: a related employee does not exist", c.Attributes(ISAFObjectAttributeEnum.SAFAttribErrorText))
        c.NextRec()
        Assert.False(c.IsValid)
        Assert.Equal(Of Object)("Code must have a value", c.Attributes(ISAFObjectAttributeEnum.SAFAttribErrorText))
    End Sub

    <Fact> Public Sub MergeRepointsRelationsAndLogs()
        Sql("INSERT INTO EREMPLOYEECAT (CODE) VALUES ('T'), ('S')")
        Sql("INSERT INTO EREMPLOYEECATREL (IDEREMPLOYEECAT, IDEREMPLOYEE) VALUES (2, 1)")
        ' Category 2 (S) is merged into target 1 (T), so the relation moves to 1 and the log entry
        ' for record 1 carries the code T.
        Assert.True(Merge(Open(New EREmployeeCat), 1, 2))
        Assert.Equal(Of Object)(1, Value("SELECT IDEREMPLOYEECAT FROM EREMPLOYEECATREL"))
        Assert.Equal(Of Object)("T", Value("SELECT CODE FROM SAFLOG WHERE IDRECORD=1 AND SAFTYPE='EREmployeeCat'"))
    End Sub

    <Fact> Public Sub DescribeType()
        Dim c As ISAFObject = Open(New EREmployeeCat)
        Dim indexes As ISAFParams = c.Attributes(ISAFObjectAttributeEnum.SAFAttribDefaultIndexes)
        Assert.Equal(Of Object)("DXCODE", ParamsValue(indexes, "U_EREmployeeCat_DXCODE", "Field_1"))
        Assert.Equal(Of Object)("IDEREMPLOYEECAT", c.Attributes(ISAFObjectAttributeEnum.SAFAttribReferenceFields)(7, 1))
        Assert.False(c.Attributes(ISAFObjectAttributeEnum.SAFAttribReadOnly))
        Assert.False(c.Attributes(ISAFObjectAttributeEnum.SAFAttribNotConnected))
        Assert.Equal(Of Object)(3012, c.Attributes(ISAFObjectAttributeEnum.SAFAttribProgId))
    End Sub

    <Fact> Public Sub Delete()
        Sql("INSERT INTO EREMPLOYEECAT (CODE) VALUES ('K1')")
        Dim c As ISAFObject = Open(New EREmployeeCat)
        Assert.True(c.Delete())
        Assert.Equal(Of Object)(0, Value("SELECT COUNT(*) FROM EREMPLOYEECAT"))
    End Sub
End Class
