' The database of stubs/db, emptied before each test, and the business objects joined to it as the server joins them.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class Db
    ''' <summary>
    ''' The connection is shared by every test, which is why parallel test runs are disabled above.
    ''' </summary>
    Protected Shared ReadOnly Connect As New SAFServer.SAFConnection(Environment.GetEnvironmentVariable("SAF_CONNECTION"))

    Protected Sub New()
        ' RESTART IDENTITY makes each test's first inserted row get ID 1.
        Sql("TRUNCATE EREMPLOYEE, EREMPLOYEECAT, EREMPLOYEECATREL, WRPERSON, WRPERSONTIMESHEET, WRPERSONACCOUNT, WRPERSONHOLDBACK, GRCOMMENT, SAFOPTION, SAFLOG RESTART IDENTITY")
    End Sub

    Protected Shared Sub Sql(statement As String)
        Connect.ExecuteSQL(statement)
    End Sub

    ''' <summary>The first value of a SELECT.</summary>
    Protected Shared Function Value(statement As String) As Object
        ' GetRows yields a two-dimensional array, and (0, 0) is its first field of its first row.
        Return CType(Connect.Parent.InitObject(statement).GetRows(), Object(,))(0, 0)
    End Function

    Protected Shared Function Open(obj As ISAFObject) As ISAFObject
        obj.SAFConnect = Connect
        ' The connection must be set before Init.
        obj.Init()
        Return obj
    End Function

    Protected Shared Function Add(obj As ISAFObject, code As String) As Boolean
        obj.AddNew()
        obj.Field("Code") = code
        Return obj.Update()
    End Function

    Protected Shared Function Merge(obj As ISAFObject, targetID As Integer, sourceID As Integer) As Boolean
        Dim params As ISAFParams = Connect.Parent.newISAFParams()
        ParamsValue(params, "TargetID") = targetID
        ParamsValue(params, "ID", "1") = sourceID
        ' The source IDs go in as a numbered list under "ID", with the merged-into record as
        ' "TargetID".
        Return obj.Execute("AggregateRecords", params)
    End Function
End Class
