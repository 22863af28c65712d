' Stand-in for the application server's helper module ServFunctions: the params tree, codes,
' uniqueness checks and the re-pointing of references when records are merged.

Public Module ServFunctions

    ''' <summary>The value of the child node name (then of its child name2); "" names the node itself. Writing makes missing nodes.</summary>
    Public Property ParamsValue(params As ISAFParams, name As String, Optional name2 As String = "") As Object
        Get
            Dim node As SAFParams = DirectCast(params, SAFParams)
            If name <> "" Then node = node.Child(name, False)
            If node IsNot Nothing AndAlso name2 <> "" Then node = node.Child(name2, False)
            Return If(node Is Nothing, Nothing, node.Value)
        End Get
        Set(value As Object)
            Dim node As SAFParams = DirectCast(params, SAFParams)
            If name <> "" Then node = node.Child(name, True)
            If name2 <> "" Then node = node.Child(name2, True)
            node.Value = value
        End Set
    End Property

    ''' <summary>The child node name, or an empty node when there is none.</summary>
    Public Function ParamsObject(params As ISAFParams, name As String) As ISAFParams
        Return If(DirectCast(params, SAFParams).Child(name, False), New SAFParams)
    End Function

    ''' <summary>obj's DXCODE when it has one, else prefix and a new GUID.</summary>
    Public Function GetDXCode(obj As ISAFObject, prefix As String) As String
        Dim code As String = CStr(obj.Field("DXCODE"))
        Return If(code <> "", code, prefix & Guid.NewGuid().ToString())
    End Function

    ''' <summary>"" when no other row of obj's table holds, in any case, the value of a field indexed ixUnique; else the message for the first clash.</summary>
    Public Function CheckUniqueFields(obj As ISAFObject) As String
        Dim db As SAFConnection = DirectCast(obj.SAFConnect, SAFConnection)
        Dim isNew As Boolean = CBool(obj.Attributes(ISAFObjectAttributeEnum.sbNewRecord))
        For Each f As SAFField In DirectCast(obj.Fields, SAFFields).Items
            If f.IndexType = IndexTypeEnum.ixUnique Then
                If CLng(db.Value("SELECT COUNT(*) FROM " & obj.SAFType & " WHERE lower(" & f.Name & ")=lower(@p0)" &
                                   If(isNew, "", " AND ID<>@p1"), CStr(obj.Field(f.Name)), If(isNew, 0, CInt(obj.Field("ID"))))) > 0 Then
                    Return obj.SAFConnect.Parent.Translate(f.Name) & " - " & obj.SAFConnect.Parent.Translate("Err_MustBeUnique")
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Points every reference that obj's Parent lists in Attributes(sbDependencies), in the tables the
    ''' database has, from sourceID to ParamsValue(params, "TargetID"). False, with the reason in obj's
    ''' error text, when the target row is missing or a statement fails.
    ''' </summary>
    Public Function AggrRec(obj As ISAFObject, sourceID As Integer, params As ISAFParams) As Boolean
        Dim db As SAFConnection = DirectCast(obj.SAFConnect, SAFConnection)
        Try
            Dim targetID As Integer = CInt(Val(ParamsValue(params, "TargetID")))
            If CLng(db.Value("SELECT COUNT(*) FROM " & obj.SAFType & " WHERE ID=@p0", targetID)) = 0 Then
                obj.Attributes(ISAFObjectAttributeEnum.sbErrorDescription) = obj.SAFType & " " & targetID & " not found."
                Return False
            End If
            If obj.Parent Is Nothing Then Return True
            Dim dependencies As Object(,) = obj.Parent.Attributes(ISAFObjectAttributeEnum.sbDependencies)
            For i As Integer = 0 To dependencies.GetUpperBound(0)
                If Not IsDBNull(db.Value("SELECT to_regclass(@p0)::text", dependencies(i, 0))) Then
                    db.Execute("UPDATE " & dependencies(i, 0) & " SET " & dependencies(i, 1) & "=@p0 WHERE " & dependencies(i, 1) & "=@p1", targetID, sourceID)
                End If
            Next
        Catch ex As Exception
            obj.Attributes(ISAFObjectAttributeEnum.sbErrorDescription) = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>True when row memberID exists in table.</summary>
    Public Function CheckCategory(connect As ISAFConnect, table As String, memberID As Integer, categoryID As Integer) As Boolean
        Return CLng(DirectCast(connect, SAFConnection).Value("SELECT COUNT(*) FROM " & table & " WHERE ID=@p0", memberID)) > 0
    End Function

End Module
