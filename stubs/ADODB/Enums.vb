' Stand-in for the ADODB COM library (ADO): the enums the code uses, with ADO's numeric values,
' since the code also passes the raw numbers.

Public Enum CursorTypeEnum
    adOpenUnspecified = -1
    adOpenForwardOnly = 0
    adOpenKeyset = 1
    adOpenDynamic = 2
    adOpenStatic = 3
End Enum

Public Enum LockTypeEnum
    adLockUnspecified = -1
    adLockReadOnly = 1
    adLockPessimistic = 2
    adLockOptimistic = 3
    adLockBatchOptimistic = 4
End Enum

Public Enum CursorLocationEnum
    adUseServer = 2
    adUseClient = 3
End Enum

Public Enum CommandTypeEnum
    adCmdText = 1
End Enum

Public Enum ParameterDirectionEnum
    adParamInput = 1
End Enum

Public Enum PersistFormatEnum
    adPersistXML = 1
End Enum

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Enum RecordStatusEnum
    adRecOK = 0
    adRecNew = 1
    adRecModified = 2
End Enum

Public Enum BookmarkEnum
    adBookmarkCurrent = 0
End Enum

Public Enum DataTypeEnum
    adEmpty = 0
    adSmallInt = 2
    adInteger = 3
    adSingle = 4
    adDouble = 5
    adDate = 7
    adBoolean = 11
    adTinyInt = 16
    adBigInt = 20
    adBinary = 128
    adChar = 129
    adNumeric = 131
    adDBDate = 133
    adDBTime = 134
    adDBTimeStamp = 135
    adVarChar = 200
    adLongVarChar = 201
End Enum
