' Wraps a generic record object (mData) that the connection supplies, and forwards nearly every
' ISAFObject member to it. Around that it adds a fixed field layout, Code and category checks, a
' uniqueness check before saving, multi-record aggregation with audit logging, and a few fixed
' attribute answers. The SAFConnect setter must run first, because it creates mData and builds its
' fields, and every other member uses mData or mSAFConnect. IsValid and a refused Update both
' store their message in mErrorDescription, which the ErrorText attribute returns. Option Compare
' Text makes the string comparisons in this file, including Select Case on names, ignore case.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Exposed to COM under the given ProgId with no generated class interface, so COM clients see only
''' ISAFObject.
''' </summary>
<ComVisible(True)> _
<ProgId("EREmployeeCat_NET.EREmployeeCat")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class EREmployeeCat
    Implements ISAFObject


    ''' <summary>
    ''' Assigned through the SAFConnect property, and used for translation, sub-queries, audit
    ''' checks, logging and creating mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created on the first SAFConnect assignment; every record, navigation and attribute call that
    ''' this class does not handle itself goes here.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property only.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the last message set by IsValid or a refused Update. It is returned through the ErrorText attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

#Region "Implemented Properties / Methods"
    ' ISAFObject.IsValid METHOD
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' RETURN: True if object is correctly initialized, false otherwise
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Copies the inner object's own error text, so ErrorText on this wrapper shows the
            ' same message.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFAttribErrorText)
                ISAFObject_IsValid = False
                Exit Property
            End If

            ' An empty set or a position past the last record counts as valid, and no field checks
            ' run.
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If

            ' Do validity checks
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' A null Code and an empty Code both fail; the message is the translated field
                ' label followed by the translated "must have a value" text.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFLangCurrent, SAFLanguageEnum.SAFLanguageDefault) & _
                                            mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFLangCurrent, SAFLanguageEnum.SAFLanguageDefault)
                ISAFObject_IsValid = False
                Exit Property
            End If

            ' Validate Category
            Dim strCategory As String = Left(Me.SAFType, Len(Me.SAFType) - 3)
            ' strCategory drops the last three characters of SAFType: "EREmployeeCat" (13 chars)
            ' becomes "EREmployee", so the query reads IDEREmployee from EREmployeeCatRel where
            ' IDEREmployeeCat equals this ID. A record with ID 0 skips the check.
            If CInt(mData.Field("ID")) <> 0 Then
                ' Forward-only read of the related rows, with this record's ID placed directly
                ' into the SQL text.
                Dim relationRowObj As ISAFObject = mSAFConnect.Parent.InitObject("SELECT ID" & strCategory & " FROM " & Me.SAFType & "Rel WHERE ID" & Me.SAFType & "=" & mData.Field("ID"), "", "", "", SAFRecordSetType.SAFRecordSetForwardOnly)
                Do While Not relationRowObj.EOF
                    ' CheckCategory gets the connection, the category name, the related row's ID
                    ' and this record's ID; the first false result ends validation with the
                    ' combined translated message.
                    If Not CheckCategory(mSAFConnect, strCategory, relationRowObj.Field("ID" & strCategory), mData.Field("ID")) Then
                        mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName", SAFLanguageEnum.SAFLangCurrent, SAFLanguageEnum.SAFLanguageDefault) & " " & _
                            mSAFConnect.Parent.Translate("Err_CatRel", SAFLanguageEnum.SAFLangCurrent, SAFLanguageEnum.SAFLanguageDefault)
                        ISAFObject_IsValid = False
                        ' Released here because Exit Property skips the release after the loop.
                        relationRowObj = Nothing
                        Exit Property
                    End If
                    ' Advances to the next relation row; the loop ends at EOF.
                    relationRowObj.NextRec()
                Loop
                relationRowObj = Nothing
            End If
            ' Reached only when Code is present and every related row passed CheckCategory.
            ISAFObject_IsValid = True

        End Get

    End Property

    ''' <summary>
    ''' Returns an Object that holds a Boolean: False until every nonzero ID child of Params has
    ''' gone through AggrRec without failure, then True.
    ''' </summary>
    Function AggregateRecords(ByRef Params As ISAFParams) As Object
        AggregateRecords = False
        Dim objID As Integer
        Dim parameter As ISAFParams

        Dim bOK As Boolean = True

        ' Each child parameter under "ID" holds one record ID; the whole Params is still passed on
        ' to AggrRec.
        For Each parameter In ParamsObject(Params, "ID")
            objID = ParamsValue(parameter, "")
            ' A zero ID is skipped and does not count as a failure.
            If objID Then
                If Not AggrRec(mData, objID, Params) Then
                    bOK = False
                End If
            End If
        Next

        ' One failed AggrRec skips logging and returns False; records already aggregated in the
        ' loop are not rolled back here.
        If bOK Then

            ' The log entry is written only when GetAudit, asked about REGISTER for this type,
            ' returns 4.
            If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, 4) = 4 Then
                ' TargetID goes through Val before CLng, so a text like "12abc" becomes 12 and
                ' non-numeric text becomes 0.
                Dim objEREmployeeCat As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & CLng(Val(ParamsValue(Params, "TargetID"))), "", "", "", SAFRecordSetType.SAFRecordSetDefault)
                ' When the target row is missing, nothing is logged but the result is still True.
                If Not objEREmployeeCat.EOF Then
                    ' The log entry records the target ID and that record's Code.
                    mSAFConnect.WriteLog(LogActionEnum.SAFLogSetByWorker, Me.SAFType, ParamsValue(Params, "TargetID"), Me.SAFType & " Aggregated/Updated", objEREmployeeCat.Field("Code"), 0)
                End If
                objEREmployeeCat = Nothing
            End If

            AggregateRecords = True
        End If
    End Function

    ''' <summary>
    ''' When params is Nothing, a new params object is created and handed back through ByRef. A
    ''' nonzero pID is stored as ID child "1", so AggregateRecords sees exactly one ID. When the
    ''' caller passes params, pID is ignored.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A pID of 0 leaves the new params empty.
            If pID Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        ' Matches without regard to case because of Option Compare Text.
        Select Case name
            Case "AggregateRecords"
                ISAFObject_Execute = AggregateRecords(params)
            Case Else
                ' Any other command goes to mData with pID 0, because any ID has already been
                ' placed in params.
                ISAFObject_Execute = mData.Execute(name, params, 0)
        End Select
    End Function
#End Region

#Region "Intialization"
    ''' <summary>
    ''' Clears mData's field list, rebuilds it and sets the base query; it is called once, when the
    ''' SAFConnect setter creates mData.
    ''' </summary>
    Private Sub initFields()
        Dim fld As ISAFField

        With mData.Fields
            ' Clearing first means the field list holds only the fields defined below.
            .Clear()

            ' Each field is created, configured and then added, so the Add order sets the field
            ' order.
            fld = .newField()
            With fld
                ' Auto-increment unique key; IsValid and the relation link depend on it, and a new
                ' record has ID 0 until saved.
                .Name = "ID"
                .FType = SAFDataType.dtInteger
                .Attributes(ISAFFieldAttributeEnum.SAFAttribAutoinc) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttribSystem) = True
                .IndexType = IndexTypeEnum.FLDindexUnique
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' Update clears bit 256 of this value on every save.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.dtFlags
                .Attributes(ISAFFieldAttributeEnum.SAFAttribSystem) = True
            End With
            .Add(fld)

            fld = .newField()
            With fld
                .Name = "RECORD_STATE"
                .FType = SAFDataType.dtChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFAttribInvisible) = True
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' Update sets this to Now before each save.
                .Name = "TS"
                .FType = SAFDataType.dtTimeStamp
                .Attributes(ISAFFieldAttributeEnum.SAFAttribSystem) = True
            End With
            .Add(fld)

            fld = .newField()
            With fld
                .Name = "NAME"
                .FType = SAFDataType.dtChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttribMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttribInvisible) = True
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' Update generates this when it is empty; DefaultIndexes declares it unique.
                .Name = "DXCODE"
                .FType = SAFDataType.dtChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttribMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttribInvisible) = True
                .IndexType = IndexTypeEnum.FLDindexNoCaseSensitive
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' IsValid requires a value here, and DefaultIndexes declares it unique.
                .Name = "CODE"
                .FType = SAFDataType.dtChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttribMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttribInvisible) = True
                .IndexType = IndexTypeEnum.FLDindexNoCaseSensitive
            End With
            .Add(fld)

            fld = .newField()
            With fld
                .Name = "CATEGORY"
                .FType = SAFDataType.dtChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttribMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttribInvisible) = True
            End With
            .Add(fld)

            fld = .newField()
            With fld
                ' Object field that loads EREMPLOYEECATREL rows through the query
                ' IDEREMPLOYEECAT=<?>, with the link property mapping IDEREMPLOYEECAT to this
                ' record's ID; IsValid reads the same table.
                .Name = "EREMPLOYEECATREL"
                .FType = SAFDataType.dtObject
                .LinkObject = "EREMPLOYEECATREL"
                .LinkAttributes = LinkAttributeEnum.SAFLinkQuery + LinkAttributeEnum.SAFLinkLocal + LinkAttributeEnum.SAFLinkMaster
                .LinkQuery = "IDEREMPLOYEECAT=<?>"
                With .LinkProperty
                    .Name = "IDEREMPLOYEECAT"
                    .Value = "ID"
                End With
            End With
            .Add(fld)
        End With

        ' Base query; callers can replace it through the Query property.
        mData.Query = "SELECT * FROM EREMPLOYEECAT"
    End Sub
#End Region

#Region "ISAFObject Implementation"

#Region "ISAFObject Properties"
    ''' <summary>
    ''' IsValid derives both the category column name and the relation table name from this string,
    ''' so changing it changes those queries.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "EREmployeeCat"
        End Get
    End Property

#End Region

#Region "ISAFObject Methods"

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

        ' An empty DXCode is generated by GetDXCode. Otherwise, when the user option
        ' UpdateRegisterXML is on, DXCode is overwritten with Code.
        If CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now
        ' x And (x Xor 256) clears bit 256 and keeps every other bit: 260 Xor 256 = 4, and 260 And
        ' 4 = 4; for 4, 4 Xor 256 = 260 and 4 And 260 = 4.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        Dim strCheckUniqueFields As String
        ' CheckUniqueFields returns an empty string when there is no conflict, otherwise the
        ' message to report.
        strCheckUniqueFields = CheckUniqueFields(mData)
        ' On a duplicate, the pending edit is cancelled and the duplicate message is stored on the
        ' data layer as a non-exception error and on this object. mData.Update is never reached.
        If strCheckUniqueFields <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFAttribExceptionError) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAFAttribErrorText) = strCheckUniqueFields
            mErrorDescription = strCheckUniqueFields
            ISAFObject_Update = False
            Exit Function
        End If

        ' Reached only after the uniqueness check passes; the save result comes from mData.
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ' Also called by Update to drop the pending edit when a duplicate is found.
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Navigation is forwarded unchanged, so cursor position, BOF and EOF live only in mData.
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' All three query flags are passed through with their defaults.
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDefault) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function


    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ' Replaces the field structure in mData, including the one built by initFields.
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function


    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        ' Defaults such as rows = -1 reach mData unchanged.
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function


#End Region

#Region "ISAFObject Properties"
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ' Returns the field collection that initFields built on mData.
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal RHS As Object)
            ' Object values other than strings are assigned directly. A dotted name splits at its
            ' first dot: for "Rel.Code" the dot is at position 4, so Left gives "Rel" and Mid
            ' gives "Code".
            If IsReference(RHS) AndAlso Not TypeOf RHS Is String Then
                ' object assignation
                mData.Field(pIndex) = RHS
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' mData is put into edit mode before the write goes into the child object.
                mData.Attributes(ISAFObjectAttributeEnum.SAFAttribEditMode) = True
                Dim index As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The part before the dot must name an object field, because its value is used as
                ' an ISAFObject.
                Dim prop As ISAFObject = mData.Field(Left(pIndex, index - 1))
                prop.Field(Mid(pIndex, index + 1)) = RHS
            Else
                ' normal assignation
                mData.Field(pIndex) = RHS
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ' Order, Filter and Query all read and write mData directly.
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal RHS As String)
            mData.Order = RHS
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal RHS As String)
            mData.Filter = RHS
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal RHS As String)
            mData.Query = RHS
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ' Bookmarks come from mData, and setting one moves mData's cursor.
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal RHS As Object)
            mData.Bookmark = RHS
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Declares ID as both clustered and primary key, plus unique indexes on DXCODE and
                ' CODE, matching the IndexType values set in initFields.
                Case ISAFObjectAttributeEnum.SAFAttribDefaultIndexes
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "U_EREmployeeCat_DXCODE", "Unique") = True
                    ParamsValue(params, "U_EREmployeeCat_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(params, "U_EREmployeeCat_CODE", "Unique") = True
                    ParamsValue(params, "U_EREmployeeCat_CODE", "Field_1") = "CODE"
                    Return params

                Case ISAFObjectAttributeEnum.SAFAttribReferenceFields
                    ' Code references
                    Dim codeReferences(,) As Object = New Object(13, 2) {}
                    codeReferences(0, 0) = "BPBalance"
                    codeReferences(0, 1) = "IDEREMPLOYEECAT"
                    codeReferences(0, 2) = False
                    codeReferences(1, 0) = "BPBalance"
                    codeReferences(1, 1) = "IDWORKERCAT"
                    codeReferences(1, 2) = False
                    codeReferences(2, 0) = "BPDaybook"
                    codeReferences(2, 1) = "IDEREMPLOYEECAT"
                    codeReferences(2, 2) = False
                    codeReferences(3, 0) = "BPDaybook"
                    codeReferences(3, 1) = "IDWORKERCAT"
                    codeReferences(3, 2) = False
                    codeReferences(4, 0) = "BPFlow"
                    codeReferences(4, 1) = "IDEREMPLOYEECAT"
                    codeReferences(4, 2) = False
                    codeReferences(5, 0) = "BPGLedger"
                    codeReferences(5, 1) = "IDEREMPLOYEECAT"
                    codeReferences(5, 2) = False
                    codeReferences(6, 0) = "BPGLedger"
                    codeReferences(6, 1) = "IDWORKERCAT"
                    codeReferences(6, 2) = False
                    codeReferences(7, 0) = "EREmployeeCatRel"
                    codeReferences(7, 1) = "IDEREMPLOYEECAT"
                    codeReferences(7, 2) = False
                    codeReferences(8, 0) = "VPInvoicesMadeOut"
                    codeReferences(8, 1) = "IDEREMPLOYEECAT"
                    codeReferences(8, 2) = False
                    codeReferences(9, 0) = "VPInvoicesMadeOut"
                    codeReferences(9, 1) = "IDWORKERCAT"
                    codeReferences(9, 2) = False
                    codeReferences(10, 0) = "VPSettlements"
                    codeReferences(10, 1) = "IDWORKERCAT"
                    codeReferences(10, 2) = False
                    codeReferences(11, 0) = "WRScheduleDoc"
                    codeReferences(11, 1) = "IDEREMPLOYEECAT"
                    codeReferences(11, 2) = True
                    codeReferences(12, 0) = "BPFlow"
                    codeReferences(12, 1) = "IDWORKERCAT"
                    codeReferences(12, 2) = False
                    codeReferences(13, 0) = "SAFNoteRow"
                    codeReferences(13, 1) = "IDEREMPLOYEECAT"
                    codeReferences(13, 2) = True
                    Return codeReferences

                Case ISAFObjectAttributeEnum.SAFAttribErrorText
                    ' Returns the text set by IsValid or a refused Update.
                    Return mErrorDescription

                ' These three attributes return constants no matter what mData holds.
                Case ISAFObjectAttributeEnum.SAFAttribReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.SAFAttribNotConnected
                    Return False
                Case ISAFObjectAttributeEnum.SAFAttribProgId
                    Return 3012
                Case Else
                    ' Every other attribute is read from mData.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal RHS As Object)
            ' Both branches forward to mData, so setting ErrorText writes mData's text, not
            ' mErrorDescription, which the getter returns.
            If IsReference(RHS) AndAlso Not TypeOf RHS Is String Then
                ' object assignation
                mData.Attributes(index) = RHS
            Else
                ' normal assignation
                mData.Attributes(index) = RHS
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on mData, not on this wrapper.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal RHS As Object)
            mData.Tag = RHS
        End Set
    End Property


    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal RHS As ISAFConnect)
            ' Only the first assignment creates mData and builds its fields; later assignments
            ' replace mSAFConnect, but mData keeps the connection it was given first.
            mSAFConnect = RHS
            If mData Is Nothing Then
                ' Initialize member object reference
                mData = mSAFConnect.GetISAFObjectImpl
                ' Points the inner object back to this wrapper as its parent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                initFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ' Stored and returned only; nothing else in this class reads it.
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal RHS As ISAFObject)
            mParent = RHS
        End Set
    End Property

#End Region

#End Region

End Class
