' Stand-in for the application server's type libraries: only the members that the business
' objects call, with the signatures that their implementing members use.
Namespace SAFTypeLibNET

    Public Enum ISAFObjectAttributeEnum
        sbErrorDescription = 1
        sbSaveParams = 2
        sbIgnoreCase = 3
        sbClusteredIndexes = 4
        sbDependencies = 5
        sbWrite = 6
        sbHaveDetails = 7
        sbSecurity = 8
        sbNewRecord = 9
        SAFAttribErrorText = sbErrorDescription
        SAFAttribExceptionError = sbSaveParams
        SAFAttribEditMode = sbIgnoreCase
        SAFAttribDefaultIndexes = sbClusteredIndexes
        SAFAttribReferenceFields = sbDependencies
        SAFAttribReadOnly = sbWrite
        SAFAttribNotConnected = sbHaveDetails
        SAFAttribProgId = sbSecurity
    End Enum

    Public Enum ISAFFieldAttributeEnum
        sbSys = 1
        sbHidden = 2
        sbTemp = 3
        sbAToPurge = 4
        sbWrite = 5
        SAFAttribAutoinc = sbSys
        SAFAttribSystem = sbHidden
        SAFAttribInvisible = sbTemp
        SAFAttribMandatory = sbAToPurge
    End Enum

    Public Enum SAFDataType
        dtSerial = 1
        dtInt = 2
        dtString = 3
        dtDateTime = 4
        dtLinkObject = 5
        dtBool = 6
        dtInteger = dtSerial
        dtFlags = dtInt
        dtChar = dtString
        dtTimeStamp = dtDateTime
        dtObject = dtLinkObject
    End Enum

    Public Enum IndexTypeEnum
        ixPrimaryKey = 1
        ixUnique = 2
        ixForeignKey = 3
        FLDindexUnique = ixPrimaryKey
        FLDindexNoCaseSensitive = ixUnique
    End Enum

    Public Enum SAFLanguageEnum
        ldDefault = 0
        ldApplication = 1
        SAFLangCurrent = ldDefault
        SAFLanguageDefault = ldApplication
    End Enum

    Public Enum LogActionEnum
        laWrite = 1
        SAFLogSetByWorker = laWrite
    End Enum

    <Flags> Public Enum LinkAttributeEnum
        lnSys = 1
        lnOneToOne = 2
        lnOneToMany = 4
        lnOneToOneM = 8
        SAFLinkQuery = 16
        SAFLinkLocal = 32
        SAFLinkMaster = 64
    End Enum

    Public Enum SAFRecordSetType
        SAFRecordSetDefault = 0
        SAFRecordSetForwardOnly = 1
        rtFreeQuery = 2
    End Enum

    Public Enum SQLExecuteEnum
        seDefault = 0
        seAggrRec = 1
    End Enum

    Public Enum SAFFindDirectionEnum
        SAFFindDefault = 0
    End Enum

    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property Attributes(index As ISAFFieldAttributeEnum) As Object
        Property IndexType As IndexTypeEnum
        Property LinkObject As String
        Property LinkAttributes As LinkAttributeEnum
        Property LinkQuery As String
        ReadOnly Property LinkProperty As ISAFProperty
    End Interface

    Public Interface ISAFFields
        Sub Clear()
        Function newField() As ISAFField
        Sub Add(fld As ISAFField)
    End Interface

    ''' <summary>The server object that ISAFConnect.Parent returns.</summary>
    Public Interface ISAFServer
        Function InitObject(text As String, Optional objectName As String = "", Optional filter As String = "", Optional order As String = "", Optional type As SAFRecordSetType = SAFRecordSetType.SAFRecordSetDefault) As ISAFObject
        Function Translate(key As String, Optional language As SAFLanguageEnum = SAFLanguageEnum.ldDefault, Optional fallback As SAFLanguageEnum = SAFLanguageEnum.ldApplication) As String
        Function newISAFParams() As SAFParamsTypeLib.ISAFParams
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        Function GetISAFObjectImpl() As ISAFObject
        Function ExecuteSQL(sql As String, Optional options As SQLExecuteEnum = SQLExecuteEnum.seDefault) As Object
        Function GetUserOption(userID As Integer, section As String, name As String, level As Integer, defaultValue As Object) As Object
        Function GetAudit(userID As Integer, section As String, name As String, level As Integer, defaultValue As Object) As Object
        Sub WriteLog(action As LogActionEnum, safType As String, recordID As Object, description As String, code As Object, level As Integer)
    End Interface

    Public Interface ISAFObject
        ReadOnly Property IsValid As Boolean
        ReadOnly Property SAFType As String
        ReadOnly Property Count As Integer
        ReadOnly Property Fields As ISAFFields
        ReadOnly Property LinkProperty As ISAFProperty
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        Property Field(pIndex As String) As Object
        Property Attributes(index As ISAFObjectAttributeEnum) As Object
        Property Order As String
        Property Filter As String
        Property Query As String
        Property Bookmark As Object
        Property Tag As Object
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
        Function Execute(name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional pID As Integer = 0) As Object
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(off As Integer, Optional start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean
        Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDefault) As Boolean
        Function ChangeStructure(newFields As ISAFFields) As Boolean
        Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object
    End Interface

End Namespace

Namespace SAFParamsTypeLib

    ''' <summary>A node of a params tree; For Each walks its children. ServFunctions reads and writes it.</summary>
    Public Interface ISAFParams
        Inherits IEnumerable
    End Interface

End Namespace
