' The ADO enums that the library's objects take and return, with ADO's documented numbers (the
' code casts them to .NET values, adds to them and tests them as bit masks).

Public Enum ADOLibraryKind
    ''' <summary>
    ''' Values are distinct powers of two (1, 2, 4, 8), so OleDb Or Odbc gives 5 without collision,
    ''' even though the enum carries no Flags attribute.
    ''' </summary>
    Unknown = 0
    OleDb = 1
    SqlClient = 2
    Odbc = 4
    OracleClient = 8
End Enum

Friend Enum SqlStatementKind
    ''' <summary>
    ''' No explicit values, so Unknown = 0, RecordsReturning = 1, Action = 2 and StreamReturning =
    ''' 3; a variable declared without assignment holds Unknown.
    ''' </summary>
    Unknown
    RecordsReturning
    Action
    StreamReturning
End Enum

Public Enum ADOCursorTypeEnum
    ''' <summary>
    ''' A field of this type left unassigned holds 0, which is adOpenForwardOnly, not
    ''' adOpenUnspecified.
    ''' </summary>
    adOpenUnspecified = -1
    adOpenForwardOnly = 0
    adOpenKeyset = 1
    adOpenDynamic = 2
    adOpenStatic = 3
End Enum

Public Enum ADOLockTypeEnum
    ''' <summary>
    ''' No member equals 0, so an unassigned field of this type holds a value that names none of
    ''' these members.
    ''' </summary>
    adLockUnspecified = -1
    adLockReadOnly = 1
    adLockPessimistic = 2
    adLockOptimistic = 3
    adLockBatchOptimistic = 4
End Enum

Public Enum ADOCursorLocationEnum
    adUseServer = 2
    adUseClient = 3
End Enum

<Flags>
Public Enum ADOCommandTypeEnum
    ''' <summary>
    ''' Text Or StoredProc gives 5; a single bit is tested with (value And adCmdStoredProc) &lt;&gt;
    ''' 0.
    ''' </summary>
    adCmdText = 1
    adCmdTable = 2
    adCmdStoredProc = 4
    adCmdUnknown = 8
    adCmdFile = 256
    adCmdTableDirect = 512
End Enum

<Flags>
Public Enum ADOConnectModeEnum
    adModeUnknown = 0
    adModeRead = 1
    adModeWrite = 2
    ''' <summary>
    ''' adModeReadWrite is Read Or Write (1 Or 2 = 3) and adModeShareExclusive is DenyRead Or
    ''' DenyWrite (4 Or 8 = 12), so a mask test on either composite needs all its bits, as in (m And
    ''' 12) = 12.
    ''' </summary>
    adModeReadWrite = 3
    adModeShareDenyRead = 4
    adModeShareDenyWrite = 8
    adModeShareExclusive = 12
    adModeShareDenyNone = 16
End Enum

Public Enum ADOIsolationLevelEnum
    adXactUnspecified = -1
    adXactChaos = 16
    ''' <summary>
    ''' Pairs share values (Browse with ReadUncommitted, CursorStability with ReadCommitted,
    ''' Isolated with Serializable), so equality cannot tell them apart and ToString may return
    ''' either name.
    ''' </summary>
    adXactReadUncommitted = 256
    adXactBrowse = 256
    adXactCursorStability = 4096
    adXactReadCommitted = 4096
    adXactRepeatableRead = 65536
    adXactSerializable = 1048576
    adXactIsolated = 1048576
End Enum

Public Enum ADOEventStatusEnum
    adStatusOK = 1
    adStatusErrorsOccurred = 2
    adStatusCantDeny = 3
    adStatusCancel = 4
    adStatusUnwantedEvent = 5
End Enum

Public Enum ADOEventReasonEnum
    adRsnAddNew = 1
    adRsnDelete = 2
    adRsnUpdate = 3
    adRsnUndoUpdate = 4
    adRsnUndoAddNew = 5
    adRsnUndoDelete = 6
    adRsnRequery = 7
    adRsnResynch = 8
    adRsnClose = 9
    adRsnMove = 10
    adRsnFirstChange = 11
    adRsnMoveFirst = 12
    adRsnMoveNext = 13
    adRsnMovePrevious = 14
    adRsnMoveLast = 15
End Enum

Public Enum ADODataTypeEnum
    adEmpty = 0
    adSmallInt = 2
    adInteger = 3
    adSingle = 4
    adDouble = 5
    adCurrency = 6
    adDate = 7
    adBSTR = 8
    adIDispatch = 9
    adError = 10
    adBoolean = 11
    adVariant = 12
    adIUnknown = 13
    adDecimal = 14
    adTinyInt = 16
    adUnsignedTinyInt = 17
    adUnsignedSmallInt = 18
    adUnsignedInt = 19
    adBigInt = 20
    adUnsignedBigInt = 21
    adFileTime = 64
    adGUID = 72
    adBinary = 128
    adChar = 129
    adWChar = 130
    adNumeric = 131
    adUserDefined = 132
    adDBDate = 133
    adDBTime = 134
    adDBTimeStamp = 135
    adChapter = 136
    adPropVariant = 138
    adVarNumeric = 139
    adVarChar = 200
    adLongVarChar = 201
    adVarWChar = 202
    adLongVarWChar = 203
    adVarBinary = 204
    adLongVarBinary = 205
End Enum

<Flags>
Public Enum ADOFieldAttributeEnum
    ''' <summary>
    ''' -1 has every bit set, so (adFldUnspecified And adFldIsNullable) is &amp;H20; check for -1 by
    ''' equality before any bit test.
    ''' </summary>
    adFldUnspecified = -1
    adFldMayDefer = &H2
    adFldUpdatable = &H4
    adFldUnknownUpdatable = &H8
    adFldFixed = &H10
    adFldIsNullable = &H20
    adFldMayBeNull = &H40
    adFldLong = &H80
    adFldRowID = &H100
    adFldRowVersion = &H200
    adFldCacheDeferred = &H1000
    adFldKeyColumn = &H8000
End Enum

<Flags>
Public Enum ADOParameterAttributesEnum
    adParamSigned = 16
    adParamNullable = 64
    adParamLong = 128
End Enum

Public Enum ADOParameterDirectionEnum
    adParamUnknown = 0
    adParamInput = 1
    adParamOutput = 2
    adParamInputOutput = 3
    adParamReturnValue = 4
End Enum

<Flags>
Public Enum ADOPropertyAttributesEnum
    adPropNotSupported = 0
    adPropRequired = 1
    adPropOptional = 2
    adPropRead = 512
    adPropWrite = 1024
End Enum

<Flags>
Public Enum ADOObjectStateEnum
    ''' <summary>
    ''' adStateClosed is 0, so (state And adStateClosed) is always 0 and HasFlag(adStateClosed) is
    ''' always True; closed is tested with state = adStateClosed. Open while executing is 1 Or 4 =
    ''' 5.
    ''' </summary>
    adStateClosed = 0
    adStateOpen = 1
    adStateConnecting = 2
    adStateExecuting = 4
    adStateFetching = 8
End Enum

Public Enum ADOEditModeEnum
    adEditNone = 0
    adEditInProgress = 1
    adEditAdd = 2
    adEditDelete = 4
End Enum

<Flags>
Public Enum ADORecordStatusEnum
    ''' <summary>
    ''' adRecOK is 0, so it can only be tested by equality, never as a bit.
    ''' </summary>
    adRecOK = 0
    adRecNew = &H1
    adRecModified = &H2
    adRecDeleted = &H4
    adRecUnmodified = &H8
    adRecConcurrencyViolation = &H800
    adRecDBDeleted = &H40000
End Enum

Public Enum ADOAffectEnum
    adAffectCurrent = 1
    adAffectGroup = 2
    adAffectAll = 3
    adAffectAllChapters = 4
End Enum

Public Enum ADOBookmarkEnum
    adBookmarkCurrent = 0
    adBookmarkFirst = 1
    adBookmarkLast = 2
End Enum

Public Enum ADOAbsEnum
    adPosUnknown = -1
    ''' <summary>
    ''' All three are negative, so they never collide with a zero or positive position.
    ''' </summary>
    adPosBOF = -2
    adPosEOF = -3
End Enum

Public Enum ADOCompareEnum
    adCompareLessThan = 0
    adCompareEqual = 1
    adCompareGreaterThan = 2
    adCompareNotEqual = 3
    adCompareNotComparable = 4
End Enum

<Flags>
Public Enum ADOCursorOptionEnum
    adHoldRecords = &H100
    adMovePrevious = &H200
    ''' <summary>
    ''' adAddNew, adDelete and adUpdate share the &amp;H1000000 bit, so (adDelete And adAddNew) is
    ''' &amp;H1000000, not 0; these are tested with (x And adAddNew) = adAddNew.
    ''' </summary>
    adAddNew = &H1000400
    adDelete = &H1000800
    adUpdate = &H1008000
    adBookmark = &H2000
    adApproxPosition = &H4000
    adUpdateBatch = &H10000
    adResync = &H20000
    adNotify = &H40000
    adFind = &H80000
    adSeek = &H400000
    adIndex = &H800000
End Enum

Public Enum ADOFilterGroupEnum
    adFilterNone = 0
    adFilterPendingRecords = 1
    adFilterAffectedRecords = 2
    adFilterFetchedRecords = 3
    adFilterPredicate = 4
    adFilterConflictingRecords = 5
End Enum

<Flags>
Public Enum ADOExecuteOptionEnum
    ''' <summary>
    ''' As with the field attributes, -1 sets every bit and must be told apart by equality.
    ''' </summary>
    adOptionUnspecified = -1
    adAsyncExecute = &H10
    adAsyncFetch = &H20
    adAsyncFetchNonBlocking = &H40
    adExecuteNoRecords = &H80
    adExecuteStream = &H400
End Enum

Public Enum ADOMarshalOptionsEnum
    adMarshalAll = 0
    adMarshalModifiedOnly = 1
End Enum

Public Enum ADOPersistFormatEnum
    adPersistADTG = 0
    adPersistXML = 1
End Enum

Public Enum ADOResyncEnum
    adResyncUnderlyingValues = 1
    adResyncAllValues = 2
End Enum

Public Enum ADOSchemaEnum
    adSchemaCatalogs = 1
    adSchemaColumns = 4
    adSchemaKeyColumnUsage = 8
    adSchemaIndexes = 12
    adSchemaProcedures = 16
    adSchemaTables = 20
    adSchemaViews = 23
    adSchemaViewColumnUsage = 24
    adSchemaProcedureParameters = 26
    adSchemaForeignKeys = 27
End Enum

Public Enum ADOSearchDirectionEnum
    ''' <summary>
    ''' The sign gives the direction: -1 backward, 1 forward.
    ''' </summary>
    adSearchBackward = -1
    adSearchForward = 1
End Enum

Public Enum ADOSeekEnum
    adSeekFirstEQ = 1
    adSeekLastEQ = 2
    adSeekAfterEQ = 4
    adSeekAfter = 8
    adSeekBeforeEQ = 16
    adSeekBefore = 32
End Enum

Public Enum ADOStringFormatEnum
    adClipString = 2
End Enum

Public Enum ADOLineSeparatorEnum
    ''' <summary>
    ''' adLF and adCR equal the character codes of line feed (10) and carriage return (13); adCRLF,
    ''' -1, stands for the pair, which has no single code.
    ''' </summary>
    adCRLF = -1
    adLF = 10
    adCR = 13
End Enum

Public Enum ADOStreamTypeEnum
    adTypeBinary = 1
    adTypeText = 2
End Enum

Public Enum ADOStreamWriteEnum
    adWriteChar = 0
    adWriteLine = 1
End Enum

Public Enum ADOStreamOpenOptionsEnum
    adOpenStreamUnspecified = -1
    adOpenStreamAsync = 1
    adOpenStreamFromRecord = 4
End Enum

Public Enum ADOSaveOptionsEnum
    adSaveCreateNotExist = 1
    adSaveCreateOverWrite = 2
End Enum

Public Enum ADORecordCreateOptionsEnum
    ''' <summary>
    ''' Values are bits although the enum has no Flags attribute; adFailIfNotExists is -1, with all
    ''' bits set.
    ''' </summary>
    adFailIfNotExists = -1
    adCreateNonCollection = 0
    adCreateCollection = &H2000
    adOpenIfExists = &H2000000
    adCreateOverwrite = &H4000000
End Enum

Public Enum ADORecordOpenOptionsEnum
    ''' <summary>
    ''' Its one member is -1, the same unspecified marker the other enums use.
    ''' </summary>
    adOpenRecordUnspecified = -1
End Enum

Public Enum ADOCopyRecordOptionsEnum
    adCopyUnspecified = -1
End Enum

Public Enum ADOMoveRecordOptionsEnum
    adMoveUnspecified = -1
End Enum

Public Enum ADORecordTypeEnum
    adSimpleRecord = 0
    adCollectionRecord = 1
    adStructDoc = 2
End Enum

Public Enum ADOADCPROP_UPDATECRITERIA_ENUM
    adCriteriaKey = 0
    adCriteriaAllCols = 1
    adCriteriaUpdCols = 2
    adCriteriaTimeStamp = 3
End Enum

<Flags>
Public Enum ADOADCPROP_UPDATERESYNC_ENUM
    adResyncNone = 0
    adResyncAutoIncrement = 1
    adResyncConflicts = 2
    adResyncUpdates = 4
    adResyncInserts = 8
    ''' <summary>
    ''' adResyncAll is 1 Or 2 Or 4 Or 8 = 15, every other nonzero member combined.
    ''' </summary>
    adResyncAll = 15
End Enum
