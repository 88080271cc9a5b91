' Stand-in for Microsoft ADO (the ADODB COM library) over PostgreSQL/Npgsql: the ADO enums the
' program uses, with ADO's values.

Namespace ADODB

    Public Enum CursorLocationEnum
        adUseNone = 1
        adUseServer = 2
        adUseClient = 3
    End Enum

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

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum DataTypeEnum
        adEmpty = 0
        adSmallInt = 2
        adInteger = 3
        adDouble = 5
        adCurrency = 6
        adDate = 7
        adBoolean = 11
        adDecimal = 14
        adBigInt = 20
        adNumeric = 131
        adDBTimeStamp = 135
        adChar = 129
        adVarChar = 200
        adLongVarChar = 201
        adVarWChar = 202
        adLongVarWChar = 203
        adVarBinary = 204
        adLongVarBinary = 205
    End Enum

    ''' <summary>
    ''' Only the input direction exists here; ADO also defines output, input-output and return-value
    ''' directions.
    ''' </summary>
    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

End Namespace
