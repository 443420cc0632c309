''' <summary>
''' The answer of DatasetIsEmpty and of other checks that can fail: True (for DatasetIsEmpty: no
''' rows), False (rows found) or Error (the query failed; see GetErrorException).
''' </summary>
Public Enum TrueFalseErrorType
    [Error] = -1
    [False] = 0
    [True] = 1
    ''' <summary>No answer yet; DatasetIsEmpty never returns it.</summary>
    Undefined = 2
End Enum

''' <summary>
''' A Yes/No flag as the database stores it: No = 0, Yes = 1.
''' </summary>
Public Enum YesNoType
    No = 0
    Yes = 1
End Enum

''' <summary>
''' The state of a connector's connection.
''' </summary>
Public Enum ConnectStatusType
    Closed = 0
    Connected = 1
End Enum

''' <summary>
''' The transaction isolation level the server reports for the connector's session.
''' </summary>
Public Enum EnumSQLIsolation
    SQLIsolation_Undefined = 0
    SQLIsolation_Committed = 1
    SQLIsolation_Snapshot = 2
End Enum

''' <summary>
''' The release of SQL Server the connector is connected to; each value is the major version
''' number the server reports.
''' </summary>
Public Enum EnumSQLVersion
    sqlUnknown = 0
    sql2005 = 9
    sql2008 = 10
    sql2012 = 11
    sql2014 = 12
    sql2016 = 13
    sql2017 = 14
    sql2019 = 15
    sql2022 = 16
End Enum
