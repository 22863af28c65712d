' Wraps an inner ISAFObject, which the connection supplies, as an employee record object that COM
' sees through ISAFObject, and forwards most calls to that inner object. The connection must be
' assigned first. Setting SAFConnect creates the inner object and defines its fields and query,
' and every other member then reads or writes through mData. Update fills in default codes, stamps
' the time and runs the uniqueness checks before it saves, then copies Code and DXCode to linked
' WRPerson rows. Delete refuses while WRPerson rows still point at the employee. AggregateRecords,
' reached through Execute, merges source employees and their payroll person rows into a target,
' and Option Compare Text makes this file's string comparisons, such as the Execute name match,
' ignore case.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' The class interface is None and the default interface is ISAFObject, so COM clients that use the
''' ProgID reach only ISAFObject members. The public AggregateRecords is reached from there through
''' Execute.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> <System.Runtime.InteropServices.ProgID("EREmployee_NET.EREmployee")> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> <System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> Public Class EREmployee
    Implements ISAFObject


#Region "SAFServer Generated Global Variables"
    ''' <summary>
    ''' Connection used for options, SQL, translations and the parent's object factory. It is
    ''' assigned through the SAFConnect property, whose first assignment also builds mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect

    ''' <summary>
    ''' Inner object that holds the records and does the real work. It stays Nothing until
    ''' SAFConnect is first set, so every forwarding member below depends on that assignment
    ''' happening first.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    'SAFServer Properties
    Private mErrorDescription As String = ""
#End Region

    ''' <summary>
    ''' Empty hook. Update calls it first, before any field is defaulted or checked, so code added
    ''' here sees the record exactly as the caller left it.
    ''' </summary>
    Private Sub OnUpdate()
    End Sub
    ''' <summary>
    ''' Order matters here. Defaults and the timestamp are written first so that CheckUniqueFields
    ''' and the IdentityCode query see the final values, and the inner save runs only after both
    ''' checks pass. A refused save returns False and does not raise.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim strError As String
        Dim r As ISAFObject

        OnUpdate()

        ' ExportCode and DXCode are each filled by a separate GetDXCode(mData, "") call when
        ' empty. A non-empty ExportCode is never changed here.
        If mData.Field("ExportCode") = "" Then
            mData.Field("ExportCode") = GetDXCode(mData, "")
        End If

        ' An empty DXCode gets a generated value. A DXCode that is already set is left alone
        ' unless the GDocument option UpdateRegisterXML is on.
        If mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf (mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If


        ' TS is stamped with Now() on every call, before either uniqueness check has run.
        mData.Field("TS") = Now()


        ' Clears only bit 256 of SYS_FLAGS and keeps the rest. With 260, 260 Xor 256 is 4 and 260
        ' And 4 is 4. With 4, 4 Xor 256 is 260 and 4 And 260 is still 4.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)

        ' CheckUniqueFields returns an empty string when the record passes; any other text is
        ' taken as the error message.
        strError = CheckUniqueFields(mData)
        ' Every rejection takes the same steps: cancel the edit, clear sbSaveParams, return False,
        ' and put the message on the inner object's sbErrorDescription and on this object's.
        If (strError <> "") Then
            CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.sbSaveParams) = False
            Update = False
            mData.Attributes(ISAFObjectAttributeEnum.sbErrorDescription) = strError
            mErrorDescription = strError
            Exit Function
        End If

        'Conditions to check for duplicate IdentityCode
        If Not Trim(mData.Field("IdentityCode")) = "" And CInt(mSAFConnect.GetUserOption(0, "Wages", "AllowRepeatedID", 0, False)) = 0 Then
            ' The duplicate check runs when IdentityCode is not blank after trimming and the Wages
            ' option AllowRepeatedID is 0. And does not short-circuit, so the option is read even
            ' when IdentityCode is blank. The count query doubles single quotes and compares the
            ' untrimmed value. For an existing row it excludes the row itself: editing ID 12 with
            ' code AB adds " AND ID <> 12". A new record gets no ID clause.
            r = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM EREmployee " &
                                              "WHERE IdentityCode = '" & Replace(mData.Field("IdentityCode"), "'", "''") & "'" &
                                              If(mData.Attributes(ISAFObjectAttributeEnum.sbNewRecord), "",
                                                " AND ID <> " & mData.Field("ID")), "",
                                                "", "", SAFRecordSetType.rtFreeQuery)
            ' Any count above zero rejects the save with the same cancel steps as the
            ' CheckUniqueFields branch.
            If r.Field("C") > 0 Then
                CancelUpdate()
                mData.Attributes(ISAFObjectAttributeEnum.sbSaveParams) = False
                Update = False
                ' The message is the translated field name, then " - ", then the translated
                ' Err_MustBeUnique text.
                strError = mSAFConnect.Parent.Translate("IdentityCode", SAFLanguageEnum.ldDefault, SAFLanguageEnum.ldApplication) & " - " & mSAFConnect.Parent.Translate("Err_MustBeUnique", SAFLanguageEnum.ldDefault, SAFLanguageEnum.ldApplication)
                mData.Attributes(ISAFObjectAttributeEnum.sbErrorDescription) = strError
                mErrorDescription = strError
                r = Nothing
                Exit Function
            End If
            r = Nothing
        End If


        ' The result is whatever the inner save returns. The WRPerson sync below is skipped when
        ' it is False.
        Update = mData.Update

        ' This runs only when mData.Update succeeded. It copies Code and DXCode to every WRPerson
        ' row whose IDEREmployee equals this record's ID as it stands after the save. Single
        ' quotes are doubled and the N prefix keeps the literals Unicode, so O'Neil
        ' is written as N'O''Neil'.
        If Update Then mSAFConnect.ExecuteSQL("UPDATE WRPerson SET " &
                               "Code=N'" & Replace(mData.Field("Code"), "'", "''") & "', DXCode=N'" & Replace(mData.Field("DXCode"), "'", "''") & "' WHERE IDEREmployee=" & mData.Field("ID"), SQLExecuteEnum.seDefault)

    End Function

    ''' <summary>
    ''' Blocks deletion while WRPerson rows still reference this employee's ID. It stores the
    ''' translated Err_DeleteEmployee text in mErrorDescription and raises an error with source
    ''' SAFServer. Delete calls this before mData.Delete, so the raise leaves the inner record
    ''' undeleted and reaches the caller as an exception rather than as a False result.
    ''' </summary>
    Private Sub OnDelete()
        Dim r As ISAFObject

        ' Uses the ID of the current record, so the check applies to whichever row mData is
        ' positioned on.
        r = mSAFConnect.Parent.InitObject("SELECT count(*) AS C FROM WRPerson WHERE IDEREmployee=" & mData.Field("ID"), "", "", "", SAFRecordSetType.rtFreeQuery)
        If r.Field("C") > 0 Then
            r = Nothing
            mErrorDescription = mSAFConnect.Parent.Translate("Err_DeleteEmployee", SAFLanguageEnum.ldDefault, SAFLanguageEnum.ldApplication)
            Err.Raise(-2147220789, "SAFServer", mErrorDescription)
        End If
        r = Nothing

    End Sub

    '% IsValid
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim strError As String

            ' The checks run in a fixed order and stop at the first failure: inner validation
            ' first, then the no-current-row case, then the required Code.
            If mData.IsValid = False Then
                ' Copies the inner object's message so that callers reading sbErrorDescription
                ' through this object see it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.sbErrorDescription)
                IsValid = False
                Exit Property
            End If

            ' At EOF there is no current row to check, so the object counts as valid.
            If mData.EOF Then
                IsValid = True
                Exit Property
            End If

            'Check the fields that are mandatory
            If (IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "") Then
                ' IsDBNull is tested first, with OrElse, so a database null never reaches the
                ' string comparison. The message joins the translated "Code" and the translated
                ' Err_MustHaveAValue text with no separator between them.
                strError = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.ldDefault, SAFLanguageEnum.ldApplication) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.ldDefault, SAFLanguageEnum.ldApplication)
                mErrorDescription = strError
                IsValid = False
                Exit Property
            End If

            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Merges each source employee listed under the ID key in Params into the employee given by
    ''' TargetID, together with the source's payroll person row. A failed merge marks the run as
    ''' failed but does not stop the loop, so later sources are still processed.
    ''' </summary>
    Public Function AggregateRecords(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object

        Dim lngSourceID As Integer
        Dim lngTargetWorkerID As Integer
        Dim rMain As ISAFObject
        Dim lngSourceWorkerID As Integer
        Dim oTargetParams As SAFParamsTypeLib.ISAFParams
        Dim blnClear As Boolean
        Dim blnFailed As Boolean
        AggregateRecords = False
        ' blnClear is reset to True for each non-zero source ID and gates that source's payroll
        ' person delete; blnFailed keeps any failure, so the result and the audit log need every
        ' source to succeed. If no source ID is non-zero, blnClear keeps its initial False and the
        ' function returns False. Example: sources 5 and 7, where 5 fails and 7 succeeds, returns False.
        For Each p As SAFParamsTypeLib.ISAFParams In ServFunctions.ParamsObject(Params, "ID")
            ' Each entry under the ID key yields one source ID. Entries that read as 0 are skipped
            ' and leave blnClear and blnFailed untouched.
            lngSourceID = ServFunctions.ParamsValue(p, "")
            If (lngSourceID <> 0) Then
                blnClear = True
                ' Both worker IDs are reset for each source, so values from the previous source
                ' never carry into this one.
                lngSourceWorkerID = 0
                lngTargetWorkerID = 0

                ' Only the first WRPerson row linked to the source is used. With no row,
                ' lngSourceWorkerID stays 0 and the payroll merge is skipped.
                rMain = mSAFConnect.Parent.InitObject("SELECT ID FROM WRPerson WHERE IDEREmployee=" & lngSourceID)
                If Not rMain.EOF Then lngSourceWorkerID = rMain.Field("ID")
                rMain = Nothing

                'Aggregate the Source
                If Not AggrRec(mData, lngSourceID, Params) Then
                    ' A failed employee merge skips all of this source's payroll steps, because
                    ' they sit in the ElseIf branch.
                    blnClear = False
                ElseIf lngSourceWorkerID <> 0 Then
                    ' Looks for a WRPerson row already linked to the target employee, other than
                    ' the source's own row. Example: target employee 3 owns person 40 and the
                    ' source person is 41, so lngTargetWorkerID becomes 40 and the two persons are
                    ' merged. If employee 3 has no person, 0 remains and person 41 is simply
                    ' relinked to employee 3.
                    rMain = mSAFConnect.Parent.InitObject("SELECT ID FROM WRPerson WHERE IDEREmployee=" & CInt(ServFunctions.ParamsValue(Params, "TargetID")) & " AND ID<>" & lngSourceWorkerID, "", "", "", SAFRecordSetType.rtFreeQuery)
                    If Not rMain.EOF Then lngTargetWorkerID = rMain.Field("ID")
                    rMain = Nothing
                    If lngTargetWorkerID = 0 Then
                        ' Relinks the source person to the target employee. Nothing is deleted on
                        ' this path, and blnClear stays True.
                        mSAFConnect.ExecuteSQL("UPDATE WRPerson SET IDEREmployee=" & CInt(ServFunctions.ParamsValue(Params, "TargetID")) & " WHERE ID=" & lngSourceWorkerID, SQLExecuteEnum.seAggrRec)
                    Else
                        ' The source person's timesheet, account and holdback rows are deleted
                        ' before the merge. They are therefore not carried to the target person,
                        ' and they stay deleted even if the merge then fails.
                        mSAFConnect.ExecuteSQL("DELETE FROM WRPersonTimeSheet WHERE IDWRPerson=" & lngSourceWorkerID, SQLExecuteEnum.seDefault)
                        mSAFConnect.ExecuteSQL("DELETE FROM WRPersonAccount WHERE IDWRPerson=" & lngSourceWorkerID, SQLExecuteEnum.seDefault)
                        mSAFConnect.ExecuteSQL("DELETE FROM WRPersonHoldback WHERE IDWRPerson=" & lngSourceWorkerID, SQLExecuteEnum.seAggrRec)
                        ' Opens the source WRPerson row as an object for AggrRec to merge from,
                        ' just as mData is passed for the employee-level merge.
                        rMain = mSAFConnect.Parent.InitObject("WRPerson", "", "ID=" & lngSourceWorkerID, "", SAFRecordSetType.rtFreeQuery)

                        ' A fresh params object carries only TargetID, set to the target person's
                        ' ID, so the employee-level params are not reused for the person merge.
                        oTargetParams = mSAFConnect.Parent.newISAFParams()
                        ParamsValue(oTargetParams, "TargetID") = lngTargetWorkerID

                        ' Merges the source payroll person (lngSourceWorkerID) into the target
                        ' employee's person (lngTargetWorkerID), which is passed as TargetID.
                        If Not AggrRec(rMain, lngSourceWorkerID, oTargetParams) Then
                            blnClear = False
                        End If

                        oTargetParams = Nothing
                        rMain = Nothing

                        ' The source person row is deleted only after its merge succeeded.
                        If (blnClear AndAlso lngSourceWorkerID <> 0) Then
                            mSAFConnect.ExecuteSQL("DELETE FROM WRPerson WHERE ID=" & lngSourceWorkerID, SQLExecuteEnum.seAggrRec)
                        End If
                    End If

                End If
                ' Once any source fails, blnFailed stays True for the rest of the loop.
                If Not blnClear Then blnFailed = True
            End If
        Next p

        ' Any failure has already set blnFailed, so at this point blnClear is True only if at
        ' least one non-zero source was processed.
        If (blnClear AndAlso Not blnFailed) Then
            ' A log entry is written only when GetAudit returns 4, the same value passed as its
            ' last argument. The target's Code is read from the table named by SAFType and becomes
            ' the log text. No entry is written if that row is missing.
            If (mSAFConnect.GetAudit(0, "REGISTER", SAFType, 0, 4) = 4) Then
                rMain = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & CInt(ServFunctions.ParamsValue(Params, "TargetID")))
                If Not rMain.EOF Then mSAFConnect.WriteLog(LogActionEnum.laWrite, SAFType, ServFunctions.ParamsValue(Params, "TargetID"), SAFType & " Aggregated/Updated", rMain.Field("Code"), 0)
                rMain = Nothing
            End If
            AggregateRecords = True
        End If
    End Function

    ''' <summary>
    ''' Dispatches named actions. AggregateRecords is handled here, and Option Compare Text makes
    ''' that name match ignore case. Any other name goes to mData.Execute. When no params are
    ''' passed, a new object is created, and because params is ByRef the caller receives it.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ' pID is used only when params was Nothing. It is stored as entry "1" under the ID
                ' key, the key AggregateRecords enumerates for its sources.
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                ' pID is not forwarded, because the inner call always receives 0. Any ID for other
                ' actions must travel inside params.
                Execute = mData.Execute(name, params, 0)
        End Select


    End Function


    ''' <summary>
    ''' Rebuilds the inner field list from scratch. The existing fields are cleared, each definition
    ''' is created with newField, configured and added, and finally the base query is set. In this
    ''' class it is called only from the first SAFConnect assignment.
    ''' </summary>
    Private Sub InitFields()
        Dim f As ISAFField
        Dim fs As ISAFFields


        fs = mData.Fields
        fs.Clear()

        '% fID 

        f = fs.newField()
        With f
            .Name = "ID"
            .FType = SAFDataType.dtSerial
            ' ID is the only field marked sbSys. It is the serial primary key that the link fields
            ' and all WRPerson SQL in this class key on.
            .Attributes(ISAFFieldAttributeEnum.sbSys) = True
            .Attributes(ISAFFieldAttributeEnum.sbHidden) = True
            .IndexType = IndexTypeEnum.ixPrimaryKey
        End With
        fs.Add(f)

        '% fSYS_FLAGS 

        f = fs.newField()
        With f
            .Name = "SYS_FLAGS"
            ' SYS_FLAGS is hidden; Update clears its 256 bit on each save.
            .FType = SAFDataType.dtInt
            .Attributes(ISAFFieldAttributeEnum.sbHidden) = True
        End With
        fs.Add(f)

        '% fRECORD_STATE 

        f = fs.newField()
        ' RECORD_STATE holds a single character and, unlike most string fields, has no sbAToPurge
        ' flag.
        With f
            .Name = "RECORD_STATE"
            .FType = SAFDataType.dtString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fTS 

        f = fs.newField()
        With f
            .Name = "TS"
            .FType = SAFDataType.dtDateTime
            ' TS is hidden and is rewritten by Update on every save attempt.
            .Attributes(ISAFFieldAttributeEnum.sbHidden) = True
        End With
        fs.Add(f)

        '% fTOWN_COUNTY 

        f = fs.newField()
        With f
            .Name = "TOWN_COUNTY"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fSURNAME 

        f = fs.newField()
        With f
            .Name = "SURNAME"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fSTREET 

        f = fs.newField()
        With f
            .Name = "STREET"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fRIGHTTOSIGN 

        f = fs.newField()
        With f
            .Name = "RIGHTTOSIGN"
            .FType = SAFDataType.dtBool
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fREGION 

        f = fs.newField()
        With f
            .Name = "REGION"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fPOSTCODE 

        f = fs.newField()
        With f
            .Name = "POSTCODE"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fPHONE 

        f = fs.newField()
        With f
            .Name = "PHONE"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fIDENTITYCODE 

        f = fs.newField()
        With f
            ' This is the value Update's duplicate query compares against other EREmployee rows
            ' when repeated IDs are not allowed.
            .Name = "IDENTITYCODE"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fIDENTITYCARD 

        f = fs.newField()
        With f
            .Name = "IDENTITYCARD"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fIDCARDNO 

        f = fs.newField()
        With f
            .Name = "IDCARDNO"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fFIRSTNAME 

        f = fs.newField()
        With f
            .Name = "FIRSTNAME"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fFILELINK 

        f = fs.newField()
        ' FILELINK is the only string field sized 255. Like RECORD_STATE, it lacks sbAToPurge.
        With f
            .Name = "FILELINK"
            .FType = SAFDataType.dtString
            .Size = 255
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fFAX 

        f = fs.newField()
        With f
            .Name = "FAX"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fEXPORTCODE 

        f = fs.newField()
        With f
            ' EXPORTCODE is filled by Update from GetDXCode when it is left empty.
            .Name = "EXPORTCODE"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fE_MAIL 

        f = fs.newField()
        With f
            .Name = "E_MAIL"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fDXCODE 

        f = fs.newField()
        ' DXCODE and CODE are the only fields marked ixUnique, matching the U_EREmployee_DXCODE
        ' and U_EREmployee_CODE unique indexes reported by Attributes(sbClusteredIndexes).
        With f
            .Name = "DXCODE"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
            .IndexType = IndexTypeEnum.ixUnique
        End With
        fs.Add(f)

        '% fCONTACTPHONE 

        f = fs.newField()
        With f
            .Name = "CONTACTPHONE"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fCODE 

        f = fs.newField()
        With f
            ' CODE is required by IsValid and copied to linked WRPerson rows after each successful
            ' save.
            .Name = "CODE"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
            .IndexType = IndexTypeEnum.ixUnique
        End With
        fs.Add(f)

        '% fCELLULAR 

        f = fs.newField()
        With f
            .Name = "CELLULAR"
            .FType = SAFDataType.dtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sbAToPurge) = True
            .Attributes(ISAFFieldAttributeEnum.sbTemp) = True
        End With
        fs.Add(f)

        '% fIDSAFFILE 

        f = fs.newField()
        ' IDSAFFILE is the column the SAFFILE link below reads, and Attributes reports it with the
        ' plain index I_EREmployee_IDSAFFILE.
        With f
            .Name = "IDSAFFILE"
            .FType = SAFDataType.dtSerial
            .Attributes(ISAFFieldAttributeEnum.sbHidden) = True
            .Attributes(ISAFFieldAttributeEnum.sbWrite) = True
            .IndexType = IndexTypeEnum.ixForeignKey
        End With
        fs.Add(f)

        'fGRCOMMENT 

        f = fs.newField()
        ' The LinkQuery names the child column IDEREMPLOYEE, and the LinkProperty pairs that same
        ' column with this record's ID field.
        With f
            .Name = "GRCOMMENT"
            .FType = SAFDataType.dtLinkObject
            .LinkObject = "GRCOMMENT"
            ' GRCOMMENT and EREMPLOYEECATREL carry lnSys on top of lnOneToOne; none of the other
            ' links has lnSys.
            .LinkAttributes = LinkAttributeEnum.lnSys Or LinkAttributeEnum.lnOneToOne
            .LinkQuery = "IDEREMPLOYEE=<?>"
            With .LinkProperty
                .Name = "IDEREMPLOYEE"
                .Value = "ID"
            End With
        End With
        fs.Add(f)

        '% fWORKERDOC 

        f = fs.newField()
        ' WORKERDOC and GDOCUMENT both link to GDOCUMENT, but through different child columns,
        ' IDWORKER and IDEREMPLOYEE. Both columns also appear as GDocument rows in the dependency
        ' list.
        With f
            .Name = "WORKERDOC"
            .FType = SAFDataType.dtLinkObject
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.lnOneToOne
            .LinkQuery = "IDWORKER=<?>"
            With .LinkProperty
                .Name = "IDWORKER"
                .Value = "ID"
            End With
        End With
        fs.Add(f)

        '% fGDOCUMENT 

        f = fs.newField()
        With f
            .Name = "GDOCUMENT"
            .FType = SAFDataType.dtLinkObject
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.lnOneToOne
            .LinkQuery = "IDEREMPLOYEE=<?>"
            With .LinkProperty
                .Name = "IDEREMPLOYEE"
                .Value = "ID"
            End With
        End With
        fs.Add(f)

        '% fEREMPLOYEECATREL 

        f = fs.newField()
        With f
            .Name = "EREMPLOYEECATREL"
            .FType = SAFDataType.dtLinkObject
            .LinkObject = "EREMPLOYEECATREL"
            .LinkAttributes = LinkAttributeEnum.lnSys Or LinkAttributeEnum.lnOneToOne
            .LinkQuery = "IDEREMPLOYEE=<?>"
            With .LinkProperty
                .Name = "IDEREMPLOYEE"
                .Value = "ID"
            End With
        End With
        fs.Add(f)

        '% fSAFUSER 

        f = fs.newField()
        With f
            .Name = "SAFUSER"
            .FType = SAFDataType.dtLinkObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.lnOneToOne
            .LinkQuery = "IDEREMPLOYEE=<?>"
            With .LinkProperty
                .Name = "IDEREMPLOYEE"
                .Value = "ID"
            End With
        End With
        fs.Add(f)

        '% fWRPERSON 

        f = fs.newField()
        ' WRPERSON is the only one-to-many link. It uses the same IDEREMPLOYEE column that Update,
        ' OnDelete and AggregateRecords query directly in SQL.
        With f
            .Name = "WRPERSON"
            .FType = SAFDataType.dtLinkObject
            .LinkObject = "WRPERSON"
            .LinkAttributes = LinkAttributeEnum.lnOneToMany
            .LinkQuery = "IDEREMPLOYEE=<?>"
            With .LinkProperty
                .Name = "IDEREMPLOYEE"
                .Value = "ID"
            End With
        End With
        fs.Add(f)

        '% fSAFFILE 

        f = fs.newField()
        ' SAFFILE reverses the direction: the child's ID is paired with this record's IDSAFFILE
        ' instead of this record's ID.
        With f
            .Name = "SAFFILE"
            .FType = SAFDataType.dtLinkObject
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.lnOneToOneM
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFFILE"
            End With
        End With
        fs.Add(f)

        ' Base query over the EREMPLOYEE table. The Query, Filter and Order properties below read
        ' and write their values on mData.
        mData.Query = "SELECT * FROM EREMPLOYEE"

    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Also used as the table name in the audit lookup in AggregateRecords and as the log
            ' type, so changing it changes both.
            SAFType = "EREmployee"
        End Get
    End Property

    ''' <summary>
    ''' This member and the navigation, count, query and row members that follow forward straight to
    ''' mData and return its result unchanged.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ' Update uses this to drop pending edits whenever one of its checks refuses the save.
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        ' OnDelete runs first and raises when WRPerson rows still reference the employee, so
        ' mData.Delete is reached only when none remain.
        OnDelete()
        Delete = mData.Delete
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDefault) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal Rows As Integer = -1, Optional ByVal Start As Object = Nothing, Optional ByVal Fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(Rows, Start, Fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' The getter passes the name through unchanged, dots included, while the setter below splits
    ''' the name on its first dot.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings are assigned directly by name, without any dot
            ' handling.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' A name with a dot sets the value on a linked object. For "SAFFILE.Name" the dot
                ' is at position 8, so Left gives "SAFFILE"; that field is read as an ISAFObject
                ' and "Name" is set on it. sbIgnoreCase is turned on for mData first and is not
                ' turned back off here.
                mData.Attributes(ISAFObjectAttributeEnum.sbIgnoreCase) = True
                Dim iIndex As Integer = InStr(1, pIndex, ".")
                Dim r As ISAFObject = mData.Field(Left(pIndex, iIndex - 1))
                r.Field(Mid(pIndex, iIndex + 1)) = Value
            Else
                mData.Field(pIndex) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query keep nothing locally; each reads and writes mData directly.
    ''' </summary>
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get

            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)

            mData.Bookmark = Value
        End Set
    End Property

    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' A few attributes are answered locally and every other index is forwarded to mData.
            Select Case index
                Case ISAFObjectAttributeEnum.sbClusteredIndexes
                    ' Describes the indexes. ID is both the clustered and the primary key, DXCODE
                    ' and CODE each get a unique one-field index, and IDSAFFILE gets a plain index
                    ' with no Unique entry.
                    Dim pParams As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams

                    ParamsValue(pParams, "Clustered") = "ID"
                    ParamsValue(pParams, "Primary") = "ID"
                    ParamsValue(pParams, "U_EREmployee_DXCODE", "Unique") = True
                    ParamsValue(pParams, "U_EREmployee_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(pParams, "U_EREmployee_CODE", "Unique") = True
                    ParamsValue(pParams, "U_EREmployee_CODE", "Field_1") = "CODE"
                    ParamsValue(pParams, "I_EREmployee_IDSAFFILE", "Field_1") = "IDSAFFILE"

                    Return pParams

                Case ISAFObjectAttributeEnum.sbDependencies
                    ' Bounds 77 and 2 give rows 0 to 77, so 78 entries. Each entry holds a table
                    ' name, a column name in that table and a Boolean flag. A table can appear
                    ' more than once with different columns, as BPGLedgerRow does four times.
                    ' Adding an entry also requires raising the first bound.
                    Dim aDependencies(77, 2) As Object

                    aDependencies(0, 0) = "GRCompany" : aDependencies(0, 1) = "IDSALESMANAGER" : aDependencies(0, 2) = True

                    aDependencies(1, 0) = "GRCompany" : aDependencies(1, 1) = "IDPURCHASINGAGENT" : aDependencies(1, 2) = True

                    aDependencies(2, 0) = "CADocRow" : aDependencies(2, 1) = "IDSENDERWORKER" : aDependencies(2, 2) = True

                    aDependencies(3, 0) = "CADocRow" : aDependencies(3, 1) = "IDRECEIVERWORKER" : aDependencies(3, 2) = True

                    aDependencies(4, 0) = "CPReportRow" : aDependencies(4, 1) = "IDEREMPLOYEE" : aDependencies(4, 2) = False

                    aDependencies(5, 0) = "CPSummaryRow" : aDependencies(5, 1) = "IDEREMPLOYEE" : aDependencies(5, 2) = False

                    aDependencies(6, 0) = "GDDraftRow" : aDependencies(6, 1) = "IDWORKER" : aDependencies(6, 2) = True

                    aDependencies(7, 0) = "GUDocumentRow" : aDependencies(7, 1) = "IDWORKER" : aDependencies(7, 2) = True

                    aDependencies(8, 0) = "GRComment" : aDependencies(8, 1) = "IDEREMPLOYEE" : aDependencies(8, 2) = False

                    aDependencies(9, 0) = "GDocument" : aDependencies(9, 1) = "IDWORKER" : aDependencies(9, 2) = True

                    aDependencies(10, 0) = "GDocument" : aDependencies(10, 1) = "IDEREMPLOYEE" : aDependencies(10, 2) = True

                    aDependencies(11, 0) = "BBooking" : aDependencies(11, 1) = "IDEREMPLOYEE" : aDependencies(11, 2) = True

                    aDependencies(12, 0) = "BBookingRow" : aDependencies(12, 1) = "IDWORKER" : aDependencies(12, 2) = True

                    aDependencies(13, 0) = "BDBookingORow" : aDependencies(13, 1) = "IDWORKER" : aDependencies(13, 2) = True

                    aDependencies(14, 0) = "BTBooking" : aDependencies(14, 1) = "IDEREMPLOYEE" : aDependencies(14, 2) = False

                    aDependencies(15, 0) = "BTBookingRow" : aDependencies(15, 1) = "IDWORKER" : aDependencies(15, 2) = False

                    aDependencies(16, 0) = "BPBookingRow" : aDependencies(16, 1) = "IDWORKER" : aDependencies(16, 2) = False

                    aDependencies(17, 0) = "BPBookingRow" : aDependencies(17, 1) = "IDEREMPLOYEE" : aDependencies(17, 2) = False

                    aDependencies(18, 0) = "BQClosingRelationRow" : aDependencies(18, 1) = "IDEREMPLOYEE" : aDependencies(18, 2) = True

                    aDependencies(19, 0) = "BPBalanceRow" : aDependencies(19, 1) = "IDEREMPLOYEE" : aDependencies(19, 2) = False

                    aDependencies(20, 0) = "BPBalanceRow" : aDependencies(20, 1) = "IDWORKER" : aDependencies(20, 2) = False

                    aDependencies(21, 0) = "BPDaybookRow" : aDependencies(21, 1) = "IDEREMPLOYEE" : aDependencies(21, 2) = False

                    aDependencies(22, 0) = "BPDaybookRow" : aDependencies(22, 1) = "IDWORKER" : aDependencies(22, 2) = False

                    aDependencies(23, 0) = "BPFlowRow" : aDependencies(23, 1) = "IDWORKER" : aDependencies(23, 2) = False

                    aDependencies(24, 0) = "BPFlowRow" : aDependencies(24, 1) = "IDEREMPLOYEE" : aDependencies(24, 2) = False

                    aDependencies(25, 0) = "BPGLedgerRow" : aDependencies(25, 1) = "IDCORRESPWORKER" : aDependencies(25, 2) = False

                    aDependencies(26, 0) = "BPGLedgerRow" : aDependencies(26, 1) = "IDWORKER" : aDependencies(26, 2) = False

                    aDependencies(27, 0) = "BPGLedgerRow" : aDependencies(27, 1) = "IDCORRESPEREMPLOYEE" : aDependencies(27, 2) = False

                    aDependencies(28, 0) = "BPGLedgerRow" : aDependencies(28, 1) = "IDEREMPLOYEE" : aDependencies(28, 2) = False

                    aDependencies(29, 0) = "EREmployeeCatRel" : aDependencies(29, 1) = "IDEREMPLOYEE" : aDependencies(29, 2) = False

                    aDependencies(30, 0) = "SAFUser" : aDependencies(30, 1) = "IDEREMPLOYEE" : aDependencies(30, 2) = True

                    ' WRPerson appears twice: under IDEREMPLOYEE with False here, and under
                    ' IDWORKER with True further down.
                    aDependencies(31, 0) = "WRPerson" : aDependencies(31, 1) = "IDEREMPLOYEE" : aDependencies(31, 2) = False

                    aDependencies(32, 0) = "MOFillOrder" : aDependencies(32, 1) = "IDWORKER" : aDependencies(32, 2) = True

                    aDependencies(33, 0) = "MRResource" : aDependencies(33, 1) = "IDWORKER" : aDependencies(33, 2) = True

                    aDependencies(34, 0) = "MOOperation" : aDependencies(34, 1) = "IDEREMPLOYEE" : aDependencies(34, 2) = True

                    aDependencies(35, 0) = "MOCompletion" : aDependencies(35, 1) = "IDWORKER" : aDependencies(35, 2) = True

                    aDependencies(36, 0) = "MOCompletion" : aDependencies(36, 1) = "IDWORKER2" : aDependencies(36, 2) = True

                    aDependencies(37, 0) = "MOWorkOrder" : aDependencies(37, 1) = "IDEREMPLOYEE" : aDependencies(37, 2) = True

                    aDependencies(38, 0) = "MOWorkOrder" : aDependencies(38, 1) = "IDWORKER" : aDependencies(38, 2) = True

                    aDependencies(39, 0) = "VDVoucherRow" : aDependencies(39, 1) = "IDWORKER" : aDependencies(39, 2) = True

                    aDependencies(40, 0) = "VDVoucherAddEntry" : aDependencies(40, 1) = "IDWORKER" : aDependencies(40, 2) = True

                    aDependencies(41, 0) = "ERPersonSupplies" : aDependencies(41, 1) = "IDRECEIVER" : aDependencies(41, 2) = True

                    aDependencies(42, 0) = "ERPersonSupplies" : aDependencies(42, 1) = "IDDELIVERER" : aDependencies(42, 2) = True

                    aDependencies(43, 0) = "DOPosition" : aDependencies(43, 1) = "IDWORKER" : aDependencies(43, 2) = True

                    aDependencies(44, 0) = "DOPositionRow" : aDependencies(44, 1) = "IDWORKER" : aDependencies(44, 2) = True

                    aDependencies(45, 0) = "PDInvoiceRow" : aDependencies(45, 1) = "IDWORKER" : aDependencies(45, 2) = True

                    aDependencies(46, 0) = "PDOrderRow" : aDependencies(46, 1) = "IDWORKER" : aDependencies(46, 2) = True

                    aDependencies(47, 0) = "SDInvoiceRow" : aDependencies(47, 1) = "IDWORKER" : aDependencies(47, 2) = True

                    aDependencies(48, 0) = "SDOrderRow" : aDependencies(48, 1) = "IDWORKER" : aDependencies(48, 2) = True

                    aDependencies(49, 0) = "SDSupplyRow" : aDependencies(49, 1) = "IDWORKER" : aDependencies(49, 2) = True

                    aDependencies(50, 0) = "GDContract" : aDependencies(50, 1) = "IDEREMPLOYEE" : aDependencies(50, 2) = True

                    aDependencies(51, 0) = "GDContract" : aDependencies(51, 1) = "IDWORKER" : aDependencies(51, 2) = True

                    aDependencies(52, 0) = "GPCReportRow" : aDependencies(52, 1) = "IDWORKER" : aDependencies(52, 2) = False

                    aDependencies(53, 0) = "DDStoreDRow" : aDependencies(53, 1) = "IDWORKER" : aDependencies(53, 2) = True

                    aDependencies(54, 0) = "SAFNote" : aDependencies(54, 1) = "IDEREMPLOYEE" : aDependencies(54, 2) = True

                    aDependencies(55, 0) = "SAFNoteRow" : aDependencies(55, 1) = "IDEREMPLOYEE" : aDependencies(55, 2) = True

                    aDependencies(56, 0) = "WRPayAccount" : aDependencies(56, 1) = "IDWORKER" : aDependencies(56, 2) = True

                    aDependencies(57, 0) = "WRPayHoldback" : aDependencies(57, 1) = "IDWORKER" : aDependencies(57, 2) = True

                    aDependencies(58, 0) = "WRPerson" : aDependencies(58, 1) = "IDWORKER" : aDependencies(58, 2) = True

                    aDependencies(59, 0) = "WRPersonAccount" : aDependencies(59, 1) = "IDWORKER" : aDependencies(59, 2) = True

                    aDependencies(60, 0) = "WRPersonHoldback" : aDependencies(60, 1) = "IDWORKER" : aDependencies(60, 2) = True

                    aDependencies(61, 0) = "WDocumentRow" : aDependencies(61, 1) = "IDWORKER" : aDependencies(61, 2) = True

                    aDependencies(62, 0) = "WQReportRow" : aDependencies(62, 1) = "IDWORKER" : aDependencies(62, 2) = False

                    aDependencies(63, 0) = "WPStatementRow" : aDependencies(63, 1) = "IDWORKER" : aDependencies(63, 2) = False

                    aDependencies(64, 0) = "WPPersonRows" : aDependencies(64, 1) = "IDWORKER" : aDependencies(64, 2) = False

                    aDependencies(65, 0) = "WPPayrollTaxRow" : aDependencies(65, 1) = "IDWORKER" : aDependencies(65, 2) = False

                    aDependencies(66, 0) = "WPReportRow" : aDependencies(66, 1) = "IDWORKER" : aDependencies(66, 2) = False

                    aDependencies(67, 0) = "WRScheduleDoc" : aDependencies(67, 1) = "IDWORKER" : aDependencies(67, 2) = True

                    aDependencies(68, 0) = "WRScheduleRecRow" : aDependencies(68, 1) = "IDWORKER" : aDependencies(68, 2) = True

                    aDependencies(69, 0) = "WRShiftRow" : aDependencies(69, 1) = "IDWORKER" : aDependencies(69, 2) = True

                    aDependencies(70, 0) = "GRArtCompletion" : aDependencies(70, 1) = "IDWORKER" : aDependencies(70, 2) = True

                    aDependencies(71, 0) = "GRArtCompletionRow" : aDependencies(71, 1) = "IDWORKER" : aDependencies(71, 2) = True

                    aDependencies(72, 0) = "GDContractRow" : aDependencies(72, 1) = "IDWORKER" : aDependencies(72, 2) = True

                    aDependencies(73, 0) = "SAFNoteCondition" : aDependencies(73, 1) = "IDEREMPLOYEE" : aDependencies(73, 2) = True

                    aDependencies(74, 0) = "WRPersonWork" : aDependencies(74, 1) = "IDEREMPLOYEE" : aDependencies(74, 2) = True

                    aDependencies(75, 0) = "ERPersonSanction" : aDependencies(75, 1) = "IDEREMPLOYEE" : aDependencies(75, 2) = True

                    aDependencies(76, 0) = "ERPersonActivity" : aDependencies(76, 1) = "IDEREMPLOYEE" : aDependencies(76, 2) = True

                    aDependencies(77, 0) = "ERPersonTraining" : aDependencies(77, 1) = "IDEREMPLOYEE" : aDependencies(77, 2) = True

                    Return aDependencies

                Case ISAFObjectAttributeEnum.sbErrorDescription
                    ' This returns mErrorDescription, which IsValid, OnDelete and a refused Update set.
                    Return mErrorDescription

                Case ISAFObjectAttributeEnum.sbWrite
                    ' sbWrite, sbHaveDetails and sbSecurity get fixed answers, and these never
                    ' reach mData.
                    Return False
                Case ISAFObjectAttributeEnum.sbHaveDetails
                    Return True
                Case ISAFObjectAttributeEnum.sbSecurity
                    Return 44
                Case Else
                    Return mData.Attributes(index)
            End Select

        End Get

        Set(ByVal Value As Object)
            ' Both branches forward the value to mData. Setting sbErrorDescription or another
            ' locally answered attribute through this object therefore does not change what the
            ' getter above returns.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The first assignment creates mData from the connection, points its Parent back at
            ' this object, hands it the same connection and defines its fields. Later assignments
            ' replace only mSAFConnect, and mData keeps the connection it was first given.
            mSAFConnect = Value
            If (mData Is Nothing) Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
