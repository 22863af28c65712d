' Stand-in for the application server: the connection (ISAFConnect), the server object behind
' ISAFConnect.Parent, the generic record object that GetISAFObjectImpl gives, its fields and the
' params tree. It keeps the rows of a query in memory and works on PostgreSQL through Npgsql.

Namespace SAFServer

    Public Class SAFConnection
        Implements ISAFConnect

        Private ReadOnly mConnectionString As String
        Private ReadOnly mServer As SAFServerObject

        Public Sub New(connectionString As String)
            mConnectionString = connectionString
            mServer = New SAFServerObject(Me)
        End Sub

        ''' <summary>Runs sql with values as the parameters @p0, @p1, ... and gives its rows.</summary>
        Friend Function Rows(sql As String, ParamArray values() As Object) As DataTable
            Dim table As New DataTable
            Using cn As New NpgsqlConnection(mConnectionString), cmd As NpgsqlCommand = Command(cn, sql, values), reader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Function

        ''' <summary>The first value of the first row, Nothing when there is no row.</summary>
        Friend Function Value(sql As String, ParamArray values() As Object) As Object
            Using cn As New NpgsqlConnection(mConnectionString), cmd As NpgsqlCommand = Command(cn, sql, values)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Friend Function Execute(sql As String, ParamArray values() As Object) As Integer
            Using cn As New NpgsqlConnection(mConnectionString), cmd As NpgsqlCommand = Command(cn, sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Shared Function Command(cn As NpgsqlConnection, sql As String, values() As Object) As NpgsqlCommand
            cn.Open()
            Dim cmd As New NpgsqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Private Function OptionValue(section As String, name As String, defaultValue As Object) As Object
            Return If(Value("SELECT VALUE FROM SAFOPTION WHERE lower(SECTION)=lower(@p0) AND lower(NAME)=lower(@p1)", section, name), defaultValue)
        End Function

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFDataObject(Me)
        End Function

        Public Function ExecuteSQL(sql As String, Optional options As SQLExecuteEnum = SQLExecuteEnum.seDefault) As Object Implements ISAFConnect.ExecuteSQL
            Return Execute(sql)
        End Function

        Public Function GetUserOption(userID As Integer, section As String, name As String, level As Integer, defaultValue As Object) As Object Implements ISAFConnect.GetUserOption
            Return OptionValue(section, name, defaultValue)
        End Function

        Public Function GetAudit(userID As Integer, section As String, name As String, level As Integer, defaultValue As Object) As Object Implements ISAFConnect.GetAudit
            Return OptionValue(section, name, defaultValue)
        End Function

        Public Sub WriteLog(action As LogActionEnum, safType As String, recordID As Object, description As String, code As Object, level As Integer) Implements ISAFConnect.WriteLog
            Execute("INSERT INTO SAFLOG (ACTION, SAFTYPE, IDRECORD, DESCRIPTION, CODE) VALUES (@p0, @p1, @p2, @p3, @p4)",
                    CInt(action), safType, CInt(recordID), description, CStr(code))
        End Sub
    End Class

    Public Class SAFServerObject
        Implements ISAFServer

        Private ReadOnly mConnect As SAFConnection

        Public Sub New(connect As SAFConnection)
            mConnect = connect
        End Sub

        ''' <summary>Loads the rows of a SELECT, or of the table named by text with filter and order.</summary>
        Public Function InitObject(text As String, Optional objectName As String = "", Optional filter As String = "", Optional order As String = "", Optional type As SAFRecordSetType = SAFRecordSetType.SAFRecordSetDefault) As ISAFObject Implements ISAFServer.InitObject
            Dim obj As New SAFDataObject(mConnect)
            If text.TrimStart().StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then
                obj.Query = text
            Else
                obj.Table = text
            End If
            obj.Filter = filter
            obj.Order = order
            obj.Init()
            Return obj
        End Function

        Public Function Translate(key As String, Optional language As SAFLanguageEnum = SAFLanguageEnum.ldDefault, Optional fallback As SAFLanguageEnum = SAFLanguageEnum.ldApplication) As String Implements ISAFServer.Translate
            Return CStr(If(mConnect.Value("SELECT VALUE FROM SAFTRANSLATION WHERE lower(NAME)=lower(@p0)", key), key))
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams
        End Function
    End Class

    ''' <summary>A params node: a value and named children in the order they were made.</summary>
    Public Class SAFParams
        Implements ISAFParams

        Public Value As Object
        Public ReadOnly Children As New List(Of KeyValuePair(Of String, SAFParams))

        Public Function Child(name As String, make As Boolean) As SAFParams
            For Each c In Children
                If String.Equals(c.Key, name, StringComparison.OrdinalIgnoreCase) Then Return c.Value
            Next
            If Not make Then Return Nothing
            Dim node As New SAFParams
            Children.Add(New KeyValuePair(Of String, SAFParams)(name, node))
            Return node
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Children.Select(Function(c) c.Value).GetEnumerator()
        End Function

        ''' <summary>The tree as indented "name = value" lines.</summary>
        Public Overrides Function ToString() As String
            Return String.Join(vbLf, Children.Select(Function(c) c.Key & If(c.Value.Value Is Nothing, "", " = " & CStr(c.Value.Value)) &
                                    String.Concat(c.Value.ToString().Split(vbLf).Where(Function(l) l <> "").Select(Function(l) vbLf & "  " & l))))
        End Function
    End Class

    Public Class SAFProperty
        Implements ISAFProperty
        Public Property Name As String = "" Implements ISAFProperty.Name
        Public Property Value As Object = "" Implements ISAFProperty.Value
    End Class

    Public Class SAFField
        Implements ISAFField

        Private ReadOnly mAttributes As New Dictionary(Of ISAFFieldAttributeEnum, Object)
        Private ReadOnly mLinkProperty As New SAFProperty

        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As SAFDataType Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
        Public Property LinkObject As String = "" Implements ISAFField.LinkObject
        Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery

        Public Property Attributes(index As ISAFFieldAttributeEnum) As Object Implements ISAFField.Attributes
            Get
                Return If(mAttributes.ContainsKey(index), mAttributes(index), False)
            End Get
            Set(value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFField.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        ''' <summary>The value converted to this field's type; Nothing and DBNull give the empty value.</summary>
        Public Function Convert(value As Object) As Object
            Dim empty As Boolean = value Is Nothing OrElse IsDBNull(value)
            Select Case FType
                Case SAFDataType.dtSerial, SAFDataType.dtInt
                    Return If(empty, 0, CInt(value))
                Case SAFDataType.dtString
                    Return If(empty, "", CStr(value))
                Case SAFDataType.dtBool
                    Return If(empty, False, CBool(value))
                Case SAFDataType.dtDateTime
                    Return If(empty OrElse CStr(value) = "", DBNull.Value, CDate(value))
                Case Else
                    Return If(empty, DBNull.Value, value)
            End Select
        End Function
    End Class

    Public Class SAFFields
        Implements ISAFFields

        Public ReadOnly Items As New List(Of SAFField)

        Public Sub Clear() Implements ISAFFields.Clear
            Items.Clear()
        End Sub

        Public Function newField() As ISAFField Implements ISAFFields.newField
            Return New SAFField
        End Function

        Public Sub Add(fld As ISAFField) Implements ISAFFields.Add
            Items.Add(fld)
        End Sub

        Public Function IndexOf(name As String) As Integer
            Return Items.FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>The generic record object: the rows of Query in memory, saved by ID.</summary>
    Public Class SAFDataObject
        Implements ISAFObject

        Private Class Row
            Public Values() As Object
            Public Loaded() As Object
            Public IsNew As Boolean
            Public Edited As Boolean
            Public ReadOnly Links As New Dictionary(Of String, ISAFObject)(StringComparer.OrdinalIgnoreCase)
        End Class

        Private mConnect As ISAFConnect
        Private mFields As ISAFFields = New SAFFields
        Private ReadOnly mRows As New List(Of Row)
        Private mPos As Integer
        Private ReadOnly mAttributes As New Dictionary(Of ISAFObjectAttributeEnum, Object)
        Private ReadOnly mLinkProperty As New SAFProperty
        Public Table As String = ""

        Public Sub New(connect As ISAFConnect)
            mConnect = connect
        End Sub

        Private ReadOnly Property Db As SAFConnection
            Get
                Return DirectCast(mConnect, SAFConnection)
            End Get
        End Property

        Private ReadOnly Property FieldList As List(Of SAFField)
            Get
                Return DirectCast(mFields, SAFFields).Items
            End Get
        End Property

        Private Function Current() As Row
            If BOF OrElse EOF Then Throw New InvalidOperationException("There is no current record.")
            Return mRows(mPos)
        End Function

        Private Function FieldIndex(name As String) As Integer
            Dim i As Integer = DirectCast(mFields, SAFFields).IndexOf(name)
            If i < 0 Then Throw New ArgumentException("Field " & name & " not found in " & SAFType & ".")
            Return i
        End Function

        Private Function SelectText() As String
            Return "SELECT * FROM (" & If(Query = "", "SELECT * FROM " & Table, Query) & ") q" &
                If(Filter = "", "", " WHERE " & Filter) & If(Order = "", "", " ORDER BY " & Order)
        End Function

        Private Function Load() As Boolean
            Dim t As DataTable = Db.Rows(SelectText())
            If FieldList.Count = 0 Then
                For Each c As DataColumn In t.Columns
                    Dim f As New SAFField With {.Name = c.ColumnName.ToUpperInvariant()}
                    Select Case Type.GetTypeCode(c.DataType)
                        Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : f.FType = SAFDataType.dtInt
                        Case TypeCode.String : f.FType = SAFDataType.dtString
                        Case TypeCode.Boolean : f.FType = SAFDataType.dtBool
                        Case TypeCode.DateTime : f.FType = SAFDataType.dtDateTime
                    End Select
                    FieldList.Add(f)
                Next
            End If
            mRows.Clear()
            For Each r As DataRow In t.Rows
                Dim row As New Row
                row.Values = FieldList.Select(Function(f) If(t.Columns.Contains(f.Name), f.Convert(r(f.Name)), f.Convert(Nothing))).ToArray()
                row.Loaded = CType(row.Values.Clone(), Object())
                mRows.Add(row)
            Next
            mPos = 0
            Return True
        End Function

        Private Function Moved() As Boolean
            mPos = Math.Max(-1, Math.Min(mPos, mRows.Count))
            Return Not (BOF OrElse EOF)
        End Function

        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return If(Parent Is Nothing, Table, Parent.SAFType)
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mRows.Count = 0 OrElse mPos < 0
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mRows.Count = 0 OrElse mPos >= mRows.Count
            End Get
        End Property

        ''' <summary>A link field reads as a generic object over LinkObject, kept with the row so that its edits are saved with it.</summary>
        Public Property Field(pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim i As Integer = FieldIndex(pIndex)
                Dim f As SAFField = FieldList(i)
                Dim row As Row = Current()
                If f.FType <> SAFDataType.dtLinkObject Then Return row.Values(i)
                If Not row.Links.ContainsKey(f.Name) Then
                    Dim link As New SAFDataObject(mConnect) With {.Table = f.LinkObject}
                    link.Filter = f.LinkQuery.Replace("<?>", CStr(row.Values(FieldIndex(CStr(f.LinkProperty.Value)))))
                    link.Init()
                    row.Links(f.Name) = link
                End If
                Return row.Links(f.Name)
            End Get
            Set(value As Object)
                Dim i As Integer = FieldIndex(pIndex)
                Dim row As Row = Current()
                If FieldList(i).FType = SAFDataType.dtLinkObject Then
                    row.Links(FieldList(i).Name) = value
                Else
                    row.Values(i) = FieldList(i).Convert(value)
                End If
                row.Edited = True
            End Set
        End Property

        Public Property Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                If index = ISAFObjectAttributeEnum.sbNewRecord Then Return Not (BOF OrElse EOF) AndAlso mRows(mPos).IsNew
                Return If(mAttributes.ContainsKey(index), mAttributes(index), Nothing)
            End Get
            Set(value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public Property Order As String = "" Implements ISAFObject.Order
        Public Property Filter As String = "" Implements ISAFObject.Filter
        Public Property Query As String = "" Implements ISAFObject.Query
        Public Property Tag As Object Implements ISAFObject.Tag
        Public Property Parent As ISAFObject Implements ISAFObject.Parent

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mPos
            End Get
            Set(value As Object)
                mPos = CInt(value)
            End Set
        End Property

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
            Set(value As ISAFConnect)
                mConnect = value
            End Set
        End Property

        Public Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
            Throw New NotSupportedException(SAFType & " has no method " & name & ".")
        End Function

        Public Function Init() As Boolean Implements ISAFObject.Init
            Return Load()
        End Function

        Public Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Return Load()
        End Function

        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            Dim row As New Row With {.IsNew = True, .Edited = True}
            row.Values = FieldList.Select(Function(f) f.Convert(Nothing)).ToArray()
            mRows.Add(row)
            mPos = mRows.Count - 1
            Return True
        End Function

        ''' <summary>Inserts or updates the current row by ID, then saves the linked objects edited through it.</summary>
        Public Function Update() As Boolean Implements ISAFObject.Update
            Dim row As Row = Current()
            Dim columns As New List(Of String)
            Dim values As New List(Of Object)
            For i As Integer = 0 To FieldList.Count - 1
                If FieldList(i).FType <> SAFDataType.dtLinkObject AndAlso Not FieldList(i).Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                    columns.Add(FieldList(i).Name)
                    values.Add(row.Values(i))
                End If
            Next
            Try
                If row.IsNew Then
                    row.Values(FieldIndex("ID")) = CInt(Db.Value("INSERT INTO " & SAFType & " (" & String.Join(", ", columns) & ") VALUES (" &
                                                 String.Join(", ", columns.Select(Function(c, i) "@p" & i)) & ") RETURNING ID", values.ToArray()))
                Else
                    values.Add(row.Values(FieldIndex("ID")))
                    Db.Execute("UPDATE " & SAFType & " SET " & String.Join(", ", columns.Select(Function(c, i) c & "=@p" & i)) &
                               " WHERE ID=@p" & columns.Count, values.ToArray())
                End If
                For Each link As SAFDataObject In row.Links.Values
                    If Not (link.BOF OrElse link.EOF) AndAlso link.mRows(link.mPos).Edited AndAlso Not link.Update() Then
                        Throw New InvalidOperationException(CStr(link.Attributes(ISAFObjectAttributeEnum.sbErrorDescription)))
                    End If
                Next
            Catch ex As Exception
                mAttributes(ISAFObjectAttributeEnum.sbErrorDescription) = ex.Message
                Return False
            End Try
            row.IsNew = False
            row.Edited = False
            row.Loaded = CType(row.Values.Clone(), Object())
            Return True
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            Dim row As Row = Current()
            If row.IsNew Then
                mRows.RemoveAt(mPos)
            Else
                row.Values = CType(row.Loaded.Clone(), Object())
                row.Links.Clear()
                row.Edited = False
            End If
            Return True
        End Function

        Public Function Delete() As Boolean Implements ISAFObject.Delete
            Dim row As Row = Current()
            Try
                If Not row.IsNew Then Db.Execute("DELETE FROM " & SAFType & " WHERE ID=@p0", row.Values(FieldIndex("ID")))
            Catch ex As Exception
                mAttributes(ISAFObjectAttributeEnum.sbErrorDescription) = ex.Message
                Return False
            End Try
            mRows.RemoveAt(mPos)
            Return True
        End Function

        Public Function Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
            mPos = If(start Is Nothing, mPos, CInt(start)) + off
            Return Moved()
        End Function

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            mPos = 0
            Return Moved()
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            mPos = mRows.Count - 1
            Return Moved()
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            mPos -= 1
            Return Moved()
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            mPos += 1
            Return Moved()
        End Function

        ''' <summary>Moves from the current row on to the first row that the SQL condition selects.</summary>
        Public Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDefault) As Boolean Implements ISAFObject.Find
            Dim ids = Db.Rows("SELECT ID FROM (" & SelectText() & ") f WHERE " & vFind).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(0))).ToList()
            Dim i As Integer = FieldIndex("ID")
            mPos = Math.Max(mPos, 0)
            Do Until EOF OrElse ids.Contains(CInt(mRows(mPos).Values(i)))
                mPos += 1
            Loop
            Return Not EOF
        End Function

        Public Function ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            mFields = newFields
            Return True
        End Function

        ''' <summary>As ADO's GetRows: values(field, row) from the current row on, which is left after the last row read.</summary>
        Public Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            mPos = Math.Max(0, If(start Is Nothing, mPos, CInt(start)))
            Dim names As String() = If(fields Is Nothing, FieldList.Where(Function(f) f.FType <> SAFDataType.dtLinkObject).Select(Function(f) f.Name).ToArray(),
                                       If(TypeOf fields Is String, {CStr(fields)}, CType(fields, IEnumerable).Cast(Of Object)().Select(Function(o) CStr(o)).ToArray()))
            Dim n As Integer = Math.Max(0, mRows.Count - mPos)
            If rows >= 0 Then n = Math.Min(n, rows)
            Dim result(names.Length - 1, n - 1) As Object
            For r As Integer = 0 To n - 1
                For c As Integer = 0 To names.Length - 1
                    result(c, r) = Field(names(c))
                Next
                mPos += 1
            Next
            Return result
        End Function
    End Class

End Namespace
