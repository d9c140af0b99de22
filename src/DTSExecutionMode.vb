''' <summary>
''' The SecFlag passed to ZenleVioSystemTools.ExecuteDTSPackage. Server (0) logs in with the SQL
''' Server user name and password that the caller passes.
''' </summary>
Public Enum DTSExecutionMode
    Server = 0
End Enum
